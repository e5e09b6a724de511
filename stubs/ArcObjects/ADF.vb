' Stand-in for ArcObjects: ESRI.ArcGIS.ADF.BaseClasses (the base classes of commands, tools, bars
' and menus, with their protected fields) and ESRI.ArcGIS.ADF.CATIDs (component category registration).
Namespace ESRI.ArcGIS.ADF.BaseClasses

    Public MustInherit Class BaseCommand
        Protected m_bitmap As Bitmap
        Protected m_caption As String
        Protected m_category As String
        Protected m_checked As Boolean
        Protected m_enabled As Boolean = True
        Protected m_helpFile As String
        Protected m_helpID As Integer
        Protected m_message As String
        Protected m_name As String
        Protected m_toolTip As String

        Public Overridable ReadOnly Property Caption As String
            Get
                Return m_caption
            End Get
        End Property
        Public Overridable ReadOnly Property Category As String
            Get
                Return m_category
            End Get
        End Property
        Public Overridable ReadOnly Property Checked As Boolean
            Get
                Return m_checked
            End Get
        End Property
        Public Overridable ReadOnly Property Enabled As Boolean
            Get
                Return m_enabled
            End Get
        End Property
        Public Overridable ReadOnly Property Tooltip As String
            Get
                Return m_toolTip
            End Get
        End Property

        Public MustOverride Sub OnCreate(ByVal hook As Object)
        Public Overridable Sub OnClick()
        End Sub
    End Class

    Public MustInherit Class BaseTool
        Inherits BaseCommand
        Protected m_cursor As Cursor

        Public Overridable ReadOnly Property Cursor As Cursor
            Get
                Return m_cursor
            End Get
        End Property

        Public Overridable Function Deactivate() As Boolean
            Return True
        End Function
        Public Overridable Function OnContextMenu(ByVal x As Integer, ByVal y As Integer) As Boolean
            Return False
        End Function
        Public Overridable Sub OnDblClick()
        End Sub
        Public Overridable Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
        End Sub
        Public Overridable Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        End Sub
        Public Overridable Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        End Sub
        Public Overridable Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        End Sub
        Public Overridable Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        End Sub
        Public Overridable Sub Refresh(ByVal hDC As Integer)
        End Sub
    End Class

    ''' <summary>One entry of a bar or menu: the identifier it names and whether a group starts there.</summary>
    Public Class BarItem
        Public ReadOnly Property Id As String
        Public ReadOnly Property BeginsGroup As Boolean
        Friend Sub New(ByVal id As String, ByVal beginsGroup As Boolean)
            Me.Id = id
            Me.BeginsGroup = beginsGroup
        End Sub
    End Class

    Public MustInherit Class BaseToolbar
        Public ReadOnly Items As New List(Of BarItem)
        Private m_group As Boolean
        Protected Sub AddItem(ByVal itemID As String)
            Items.Add(New BarItem(itemID, m_group))
            m_group = False
        End Sub
        Protected Sub BeginGroup()
            m_group = True
        End Sub
        Public MustOverride ReadOnly Property Caption As String
        Public MustOverride ReadOnly Property Name As String
    End Class

    Public MustInherit Class BaseMenu
        Public ReadOnly Items As New List(Of BarItem)
        Private m_group As Boolean
        Protected Sub AddItem(ByVal itemID As String)
            Items.Add(New BarItem(itemID, m_group))
            m_group = False
        End Sub
        Protected Sub BeginGroup()
            m_group = True
        End Sub
        Public MustOverride ReadOnly Property Caption As String
        Public MustOverride ReadOnly Property Name As String
    End Class

End Namespace

Namespace ESRI.ArcGIS.ADF.CATIDs

    ''' <summary>The command category: registration keys are kept for the session.</summary>
    Public NotInheritable Class MxCommands
        Private Sub New()
        End Sub
        Public Shared ReadOnly Registered As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Registering here only adds the key to an in-memory set that lasts as long as the
        ''' process, whereas ArcObjects' MxCommands.Register records the class under the component
        ''' category in the Windows registry.
        ''' </summary>
        Public Shared Sub Register(ByVal regKey As String)
            Registered.Add(regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            Registered.Remove(regKey)
        End Sub
    End Class

    ''' <summary>The command bar category: registration keys are kept for the session.</summary>
    Public NotInheritable Class MxCommandBars
        Private Sub New()
        End Sub
        Public Shared ReadOnly Registered As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' As with MxCommands, this only keeps the key in memory for the session rather than
        ''' writing a registry entry for the component category.
        ''' </summary>
        Public Shared Sub Register(ByVal regKey As String)
            Registered.Add(regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            Registered.Remove(regKey)
        End Sub
    End Class

End Namespace
