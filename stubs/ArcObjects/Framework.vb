' Stand-in for ArcObjects: ESRI.ArcGIS.Framework and ESRI.ArcGIS.ArcMapUI, the application side
' of the host: the application object (AppRef), its document, status bar, mouse cursor and the
' command bars, whose items are resolved among the loaded classes by ProgId, full name or ClassId.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses

Namespace ESRI.ArcGIS.Framework

    Public Interface IApplication
        ReadOnly Property Document As IDocument
        ReadOnly Property hWnd As Integer
        ReadOnly Property StatusBar As IStatusBar
        Property CurrentTool As ICommandItem
        Function FindExtensionByName(ByVal extensionName As String) As Object
    End Interface

    Public Interface IDocument
        ReadOnly Property CommandBars As ICommandBars
    End Interface

    Public Interface ICommandItem
        Property Group As Boolean
        ReadOnly Property Index As Integer
        Sub Delete()
        Sub Refresh()
    End Interface

    Public Interface ICommandBar
        Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False) As ICommandItem
        Function Add(ByVal identifier As Object, Optional ByVal index As Object = Nothing) As ICommandItem
        Sub Refresh()
    End Interface

    Public Interface ICommandBars
        Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False, Optional ByVal noCreate As Boolean = False) As ICommandItem
    End Interface

    Public Interface IMouseCursor
        Sub SetCursor(ByVal cursorID As Object)
    End Interface

    Public Class MouseCursor
        Implements IMouseCursor
        ''' <summary>2 is the hourglass; any other id the default pointer.</summary>
        Public Sub SetCursor(ByVal cursorID As Object) Implements IMouseCursor.SetCursor
            Cursor.Current = If(CInt(cursorID) = 2, Cursors.WaitCursor, Cursors.Default)
        End Sub
    End Class
    Public Class MouseCursorClass
        Inherits MouseCursor
    End Class

    ''' <summary>The classes the host loaded, and the one instance of each command it created.</summary>
    Public NotInheritable Class CommandRegistry
        Private Sub New()
        End Sub
        Public Shared ReadOnly Types As New List(Of Type)
        Friend Shared ReadOnly Instances As New Dictionary(Of Type, Object)

        ''' <summary>The text of an identifier given as a string or a UID.</summary>
        Public Shared Function IdText(ByVal identifier As Object) As String
            If TypeOf identifier Is IUID Then identifier = DirectCast(identifier, IUID).Value
            Return If(identifier Is Nothing, "", CStr(identifier))
        End Function

        ''' <summary>True when a class answers to an identifier: its ProgId, full name or ClassId.</summary>
        Public Shared Function Matches(ByVal t As Type, ByVal id As String) As Boolean
            If t Is Nothing OrElse String.IsNullOrEmpty(id) Then Return False
            Dim prog = t.GetCustomAttributes(GetType(ProgIdAttribute), False).OfType(Of ProgIdAttribute)().FirstOrDefault()
            If prog IsNot Nothing AndAlso String.Equals(prog.Value, id, StringComparison.OrdinalIgnoreCase) Then Return True
            If String.Equals(t.FullName, id, StringComparison.OrdinalIgnoreCase) Then Return True
            Dim g As Guid
            Return Guid.TryParse(id.Trim("{"c, "}"c), g) AndAlso (g = t.GUID OrElse t.GetCustomAttributes(False).OfType(Of Microsoft.VisualBasic.ComClassAttribute)().Any(Function(c) String.Equals(c.ClassID, g.ToString(), StringComparison.OrdinalIgnoreCase)))
        End Function

        Public Shared Function Resolve(ByVal identifier As Object) As Type
            Dim id = IdText(identifier)
            Return Types.FirstOrDefault(Function(t) Matches(t, id))
        End Function

        ''' <summary>The host's one instance of a command class, created and hooked on first use.</summary>
        Public Shared Function Instance(ByVal t As Type, ByVal app As Object) As Object
            Dim o As Object = Nothing
            If Not Instances.TryGetValue(t, o) Then
                o = Activator.CreateInstance(t)
                Instances(t) = o
                If TypeOf o Is BaseCommand Then DirectCast(o, BaseCommand).OnCreate(app)
            End If
            Return o
        End Function
    End Class

    ''' <summary>An item on a bar: a command, a tool or a nested bar.</summary>
    Public Class CommandItem
        Implements ICommandItem
        Friend Parent As CommandBar
        Public ReadOnly Property Type As Type
        Public ReadOnly Property Command As Object
        Public Property Group As Boolean Implements ICommandItem.Group

        Friend Sub New(ByVal t As Type, ByVal command As Object)
            Type = t
            Me.Command = command
        End Sub

        Public ReadOnly Property Index As Integer Implements ICommandItem.Index
            Get
                Return If(Parent Is Nothing, 0, Parent.Items.IndexOf(Me))
            End Get
        End Property

        Public Sub Delete() Implements ICommandItem.Delete
            If Parent IsNot Nothing Then Parent.Items.Remove(Me)
            Parent = Nothing
            CommandBars.Changed()
        End Sub

        Public Sub Refresh() Implements ICommandItem.Refresh
            CommandBars.Changed()
        End Sub
    End Class

    ''' <summary>A toolbar or menu built from the project's BaseToolbar or BaseMenu class.</summary>
    Public Class CommandBar
        Inherits CommandItem
        Implements ICommandBar

        Public ReadOnly Items As New List(Of CommandItem)
        Public ReadOnly Property Name As String
        Public ReadOnly Property Caption As String
        Private ReadOnly m_app As Object

        ''' <summary>Builds the bar from a bar class: items that resolve to no loaded class are left out.</summary>
        Public Sub New(ByVal t As Type, ByVal app As Object)
            MyBase.New(t, Activator.CreateInstance(t))
            m_app = app
            Dim items As IEnumerable(Of BarItem)
            If TypeOf Command Is BaseToolbar Then
                Dim bar = DirectCast(Command, BaseToolbar)
                Name = bar.Name : Caption = bar.Caption : items = bar.Items
            Else
                Dim menu = DirectCast(Command, BaseMenu)
                Name = menu.Name : Caption = menu.Caption : items = menu.Items
            End If
            For Each it In items
                Dim item = Create(it.Id)
                If item IsNot Nothing Then
                    item.Group = it.BeginsGroup
                    item.Parent = Me
                    Me.Items.Add(item)
                End If
            Next
        End Sub

        Private Function Create(ByVal identifier As Object) As CommandItem
            Dim t = CommandRegistry.Resolve(identifier)
            If t Is Nothing Then Return Nothing
            If GetType(BaseToolbar).IsAssignableFrom(t) OrElse GetType(BaseMenu).IsAssignableFrom(t) Then Return New CommandBar(t, m_app)
            Return New CommandItem(t, CommandRegistry.Instance(t, m_app))
        End Function

        Friend Function Identifies(ByVal id As String) As Boolean
            Return String.Equals(Name, id, StringComparison.OrdinalIgnoreCase) OrElse CommandRegistry.Matches(Type, id)
        End Function

        Public Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False) As ICommandItem Implements ICommandBar.Find
            Dim id = CommandRegistry.IdText(identifier)
            For Each item In Items
                If CommandRegistry.Matches(item.Type, id) OrElse (TypeOf item Is CommandBar AndAlso DirectCast(item, CommandBar).Identifies(id)) Then Return item
            Next
            If Not noRecurse Then
                For Each bar In Items.OfType(Of CommandBar)()
                    Dim found = bar.Find(identifier, False)
                    If found IsNot Nothing Then Return found
                Next
            End If
            Return Nothing
        End Function

        Public Function Add(ByVal identifier As Object, Optional ByVal index As Object = Nothing) As ICommandItem Implements ICommandBar.Add
            Dim item = Create(identifier)
            If item Is Nothing Then Return Nothing
            Dim at = If(index Is Nothing OrElse TypeOf index Is Reflection.Missing, Items.Count, Math.Max(0, Math.Min(Items.Count, CInt(index))))
            item.Parent = Me
            Items.Insert(at, item)
            CommandBars.Changed()
            Return item
        End Function

        Public Overloads Sub Refresh() Implements ICommandBar.Refresh
            CommandBars.Changed()
        End Sub
    End Class

    ''' <summary>The host's bars.</summary>
    Public Class CommandBars
        Implements ICommandBars
        Public ReadOnly Bars As New List(Of CommandBar)
        ''' <summary>Raised when an item is added, deleted or refreshed: the host redraws its bars.</summary>
        Public Shared Event ItemsChanged()

        Friend Shared Sub Changed()
            RaiseEvent ItemsChanged()
        End Sub

        Public Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False, Optional ByVal noCreate As Boolean = False) As ICommandItem Implements ICommandBars.Find
            Dim id = CommandRegistry.IdText(identifier)
            For Each bar In Bars
                If bar.Identifies(id) Then Return bar
            Next
            If Not noRecurse Then
                For Each bar In Bars
                    Dim found = bar.Find(identifier, False)
                    If found IsNot Nothing Then Return found
                Next
            End If
            Return Nothing
        End Function
    End Class

    ''' <summary>The application object every command gets as its hook.</summary>
    Public Class AppRef
        Implements IApplication, IMxApplication

        Private ReadOnly m_document As MxDocument
        Private ReadOnly m_display As ScreenDisplay
        Private ReadOnly m_statusBar As New StatusBar()
        Private m_currentTool As ICommandItem
        Public Property Window As Form
        ''' <summary>Raised when a command makes an item the current tool.</summary>
        Public Event CurrentToolChanged(ByVal item As ICommandItem)

        Public Sub New(ByVal document As MxDocument, ByVal display As ScreenDisplay)
            m_document = document
            m_display = display
        End Sub

        Public ReadOnly Property Document As IDocument Implements IApplication.Document
            Get
                Return m_document
            End Get
        End Property

        Public ReadOnly Property Display As IAppDisplay Implements IMxApplication.Display
            Get
                Return m_display
            End Get
        End Property

        Public ReadOnly Property hWnd As Integer Implements IApplication.hWnd
            Get
                Return If(Window Is Nothing, 0, Window.Handle.ToInt32())
            End Get
        End Property

        Public ReadOnly Property StatusBar As IStatusBar Implements IApplication.StatusBar
            Get
                Return m_statusBar
            End Get
        End Property

        Public Property CurrentTool As ICommandItem Implements IApplication.CurrentTool
            Get
                Return m_currentTool
            End Get
            Set(ByVal value As ICommandItem)
                m_currentTool = value
                RaiseEvent CurrentToolChanged(value)
            End Set
        End Property

        ''' <summary>The editor is the one extension there is.</summary>
        Public Function FindExtensionByName(ByVal extensionName As String) As Object Implements IApplication.FindExtensionByName
            ' Unlike ArcMap, which returns its one loaded extension of that name or Nothing for an
            ' unknown name, this ignores the name and builds a new Editor on every call, so two
            ' calls never give the same object.
            Return New ESRI.ArcGIS.Editor.Editor()
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.ArcMapUI

    Public Interface IMxApplication
        ReadOnly Property Display As IAppDisplay
    End Interface

    Public Interface IMxDocument
        ReadOnly Property ActiveView As IActiveView
        ReadOnly Property FocusMap As IMap
        ReadOnly Property SearchTolerance As Double
        Sub UpdateContents()
    End Interface

    Public Interface IDocumentEvents_Event
        Event NewDocument()
        Event OpenDocument()
    End Interface

    Public Class MxDocument
        Implements ESRI.ArcGIS.Framework.IDocument, IMxDocument, IDocumentEvents_Event

        Private ReadOnly m_map As Map
        Private ReadOnly m_bars As New ESRI.ArcGIS.Framework.CommandBars()
        ''' <summary>The search tolerance in pixels.</summary>
        Public Property SearchTolerancePixels As Integer = 3

        Public Event NewDocument() Implements IDocumentEvents_Event.NewDocument
        ''' <summary>Declared for the commands that listen to it; the host opens no map document,
        ''' so nothing raises it.</summary>
        Public Event OpenDocument() Implements IDocumentEvents_Event.OpenDocument

        Public Sub New(ByVal map As Map)
            m_map = map
        End Sub

        ''' <summary>The host has made this document, new, and created the commands: they hear
        ''' NewDocument, as in ArcMap at start.</summary>
        Public Sub FireNewDocument()
            RaiseEvent NewDocument()
        End Sub

        Public ReadOnly Property CommandBars As ESRI.ArcGIS.Framework.ICommandBars Implements ESRI.ArcGIS.Framework.IDocument.CommandBars
            Get
                Return m_bars
            End Get
        End Property

        Public ReadOnly Property ActiveView As IActiveView Implements IMxDocument.ActiveView
            Get
                Return m_map
            End Get
        End Property

        Public ReadOnly Property FocusMap As IMap Implements IMxDocument.FocusMap
            Get
                Return m_map
            End Get
        End Property

        ''' <summary>The search tolerance in map units at the current scale.</summary>
        Public ReadOnly Property SearchTolerance As Double Implements IMxDocument.SearchTolerance
            Get
                Return SearchTolerancePixels * DirectCast(m_map.ScreenDisplay.DisplayTransformation, DisplayTransformation).Scale
            End Get
        End Property

        ''' <summary>
        ''' In ArcMap, UpdateContents refreshes the table of contents; here it only calls the map's
        ''' Refresh.
        ''' </summary>
        Public Sub UpdateContents() Implements IMxDocument.UpdateContents
            m_map.Refresh()
        End Sub
    End Class

End Namespace
