' Stand-in for ArcObjects: ESRI.ArcGIS.esriSystem and ESRI.ArcGIS.SystemUI, as far as the project uses them.
Namespace ESRI.ArcGIS.esriSystem

    Public Interface ISet
        Sub Add(ByVal unk As Object)
    End Interface

    Public Interface IClone
        Function Clone() As IClone
    End Interface

    Public Interface IUID
        Property Value As Object
    End Interface

    ''' <summary>An identifier of a command, tool, bar or extension: a "{GUID}", a ProgId or a name.</summary>
    Public Class UID
        Implements IUID
        Public Property Value As Object Implements IUID.Value
    End Class

    Public Class UIDClass
        Inherits UID
    End Class

    Public Interface IStatusBar
        Property Message(ByVal pane As Integer) As String
    End Interface

    Public Class StatusBar
        Implements IStatusBar
        Private ReadOnly m_messages As New Dictionary(Of Integer, String)
        Public Event MessageChanged(ByVal pane As Integer, ByVal text As String)
        Public Property Message(ByVal pane As Integer) As String Implements IStatusBar.Message
            Get
                Dim s As String = Nothing
                m_messages.TryGetValue(pane, s)
                Return s
            End Get
            Set(ByVal value As String)
                m_messages(pane) = value
                RaiseEvent MessageChanged(pane, value)
            End Set
        End Property
    End Class

End Namespace

Namespace ESRI.ArcGIS.SystemUI

    Public Enum esriCmdBarType
        esriCmdBarTypeToolbar = 0
    End Enum

    Public Interface ICompletionNotify
    End Interface

    ''' <summary>A command that shows a window control of its own on a bar.</summary>
    Public Interface IToolControl
        ReadOnly Property hWnd As Integer
        Function OnDrop(ByVal barType As esriCmdBarType) As Boolean
        Sub OnFocus(ByVal complete As ICompletionNotify)
    End Interface

End Namespace
