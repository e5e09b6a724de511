' Defines the ArcMap menu and toolbars of the add-in and one tool that embeds a window in a
' command bar. ETGRMenu holds the name combo and both toolbars, and each toolbar lists its
' commands by ProgID, many of them read from ResourceStrings. ETGRNameCombo runs when ArcMap
' creates it: it stores the application and its document in the shared MapSession state, then
' gives ArcMap the window handle of MapSession.Session.NameCombo to host. Each class records its
' CLSID in an ArcGIS component category when the assembly is COM-registered, and removes that
' record when it is unregistered.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports Support

Namespace EvdaTo

''' <summary>
''' Top-level menu whose constructor fills it with three items by ProgID string. The menu shows them
''' in the order of the AddItem calls.
''' </summary>
<ComClass(ETGRMenu.ClassId, ETGRMenu.InterfaceId, ETGRMenu.EventsId), _
ProgId("RenveTia10.ETGRMenu")> _
Public NotInheritable Class ETGRMenu
  Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseMenu

  ''' <summary>
  ''' ComClass takes these three GUIDs as the class, interface and events identifiers. Changing one
  ''' gives the class a new COM identity, so it must be registered again.
  ''' </summary>
  Public Const ClassId As String = "d5a49144-13bb-4a66-9238-78f7efd236f5"
  Public Const InterfaceId As String = "67b0128d-128f-451c-ae9b-e359ec2a3b20"
  Public Const EventsId As String = "425e4a63-6336-4a64-8d2e-8944ae1f807f"

  Public Sub New()
    MyBase.New()

    MyBase.AddItem("EvdaTo.ETGRNameCombo")
    MyBase.AddItem("EvdaTo.ETGRToolbar")
    MyBase.AddItem("EvdaTo.NORTENIXMainToolbar")
  End Sub

#Region "COM Registration Function(s)"
  ''' <summary>
  ''' Runs when the assembly is registered for COM. ComVisible(False) keeps the method itself off
  ''' the COM interface.
  ''' </summary>
  <System.Runtime.InteropServices.ComRegisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
  Public Shared Sub RegisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryRegistration(registerType)

    'Add any COM registration code after the ArcGISCategoryRegistration() call

  End Sub

  <System.Runtime.InteropServices.ComUnregisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
  Public Shared Sub UnregisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryUnregistration(registerType)

    'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

  End Sub

#Region "ArcGIS Component Category Registrar generated code"
  ''' <summary>
  ''' The doubled braces in the format string are literal braces, so a type GUID g gives the key
  ''' HKEY_CLASSES_ROOT\CLSID\{g}. The key is filed under MxCommandBars, the category for menus and
  ''' toolbars.
  ''' </summary>
  Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

  End Sub
  ''' <summary>
  ''' Removes the same key that ArcGISCategoryRegistration built, so it must be formatted the same
  ''' way.
  ''' </summary>
  Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

  End Sub

#End Region
#End Region

  ''' <summary>
  ''' Caption is the text shown on the menu, and Name is its identifier.
  ''' </summary>
  Public Overrides ReadOnly Property Caption() As String
    Get
      Return _
        "RenveTia10"
    End Get
  End Property

  Public Overrides ReadOnly Property Name() As String
    Get
      Return _
        "RenveTia"
    End Get
  End Property

End Class

''' <summary>
''' Tool that implements IToolControl, so the command bar hosts a window supplied through hWnd
''' instead of drawing a plain button.
''' </summary>
<ComClass(ETGRNameCombo.ClassId, ETGRNameCombo.InterfaceId, ETGRNameCombo.EventsId), _
ProgId("RenveTia10.ETGRNameCombo")> _
Public NotInheritable Class ETGRNameCombo

  Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool
  Implements ESRI.ArcGIS.SystemUI.IToolControl

  Public Const ClassId As String = "9b2a0af0-da67-4c2e-ac29-28301b2168e1"
  Public Const InterfaceId As String = "76fe4af4-0299-4a96-9fad-c9ecf0635fc2"
  Public Const EventsId As String = "0499c292-d492-4e43-94ee-aa8df765f5e3"

  Private cDocumentEvents As ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event
  Private cActiveViewEvents As ESRI.ArcGIS.Carto.IActiveViewEvents_Event

  ''' <summary>
  ''' Document taken from the hook in OnCreate and passed on to MapSession.Session.
  ''' </summary>
  Private mxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
  Private ET_Map As ESRI.ArcGIS.Carto.IMap

  ''' <summary>
  ''' Fills the BaseTool fields that ArcMap reads for text and help. m_helpID 1056 is looked up in
  ''' the file given by MapSession.HelpFilePath.
  ''' </summary>
  Public Sub New()
    m_category = _
      "" 'localizable text
    m_caption = _
      "Get R (name of 3D Map)" 'localizable text
    m_message = _
      "Get R" 'localizable text
    m_toolTip = _
      "Get R" 'localizable text
    m_name = "Get R" 'unique id, non-localizable (e.g. "MyCategory_ArcMapTool")
    m_helpID = 1056
    m_helpFile = MapSession.HelpFilePath
  End Sub

#Region "COM Registration Function(s)"
  <ComRegisterFunction(), ComVisible(False)> _
  Public Shared Sub RegisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryRegistration(registerType)

    'Add any COM registration code after the ArcGISCategoryRegistration() call

  End Sub

  <ComUnregisterFunction(), ComVisible(False)> _
  Public Shared Sub UnregisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryUnregistration(registerType)

    'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

  End Sub

#Region "ArcGIS Component Category Registrar generated code"
  Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

  End Sub
  Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

  End Sub

#End Region
#End Region

  ''' <summary>
  ''' ArcMap passes its application object as hook. Only an IMxApplication hook fills the shared
  ''' session. Any other hook disables the tool, and a Nothing hook leaves every field unchanged.
  ''' </summary>
  Overrides Sub OnCreate(ByVal hook As Object)


    Try
      If Not hook Is Nothing Then

        If TypeOf (hook) Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
          ' The application is stored before the document is read, so MapSession.MxApplication is
          ' set even if a later step throws into the Catch.
          MapSession.MxApplication = hook
          ' The hook is cast to IApplication to reach Document, which is then held as an
          ' IMxDocument.
          mxDoc = CType(hook, ESRI.ArcGIS.Framework.IApplication).Document
          MapSession.Session.MapDocument = mxDoc
          MapSession.Session.Application = hook

        Else
          m_enabled = False
        End If
      End If

    Catch ex As Exception
      ' Err.Description holds the message of the exception just caught. The dialog caption comes
      ' from the resource table.
      MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(9361))
    End Try
  End Sub

  ''' <summary>
  ''' The command bar embeds the window whose handle this returns, here NameCombo. In
  ''' a 64-bit process IntPtr.ToInt32 throws OverflowException when the handle value does not fit in
  ''' 32 bits.
  ''' </summary>
  Public ReadOnly Property hWnd() As Integer Implements ESRI.ArcGIS.SystemUI.IToolControl.hWnd
    Get
      hWnd = MapSession.Session.Handle.ToInt32
      hWnd = MapSession.Session.NameCombo.Handle.ToInt32
    End Get
  End Property

  ''' <summary>
  ''' Returns True only for toolbars. For any other bar type the function ends without a Return, so
  ''' Visual Basic returns the default False and the control cannot be placed there.
  ''' </summary>
  Public Function OnDrop(ByVal barType As esriCmdBarType) As Boolean Implements ESRI.ArcGIS.SystemUI.IToolControl.OnDrop
    If barType = esriCmdBarType.esriCmdBarTypeToolbar Then Return True
  End Function

  Public Sub OnFocus(ByVal complete As ESRI.ArcGIS.SystemUI.ICompletionNotify) Implements ESRI.ArcGIS.SystemUI.IToolControl.OnFocus

  End Sub

  ''' <summary>
  ''' Always reports the tool as enabled.
  ''' </summary>
  Public Overrides ReadOnly Property Enabled() As Boolean
    Get
      Return True
    End Get
  End Property

  Public Overrides Sub OnClick()

  End Sub

  ''' <summary>
  ''' F2 opens help topic ET_HELP_102 through MapSession.ET_ShowHelp. Any exception is swallowed, so
  ''' a help failure never reaches ArcMap.
  ''' </summary>
  Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
    Dim strTopic As String
    Try

      'HANDLES 113 = F2 key
      If keyCode = Keys.F2 Then

        strTopic = "ET_HELP_102"
        MapSession.ET_ShowHelp(0, strTopic)

      End If

    Catch ex As System.Exception

    End Try

  End Sub
  ''' <summary>
  ''' Key-down and mouse input are ignored. Only OnKeyUp responds.
  ''' </summary>
  Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
  End Sub
  Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
  End Sub
  Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
  End Sub
  Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
  End Sub

End Class

''' <summary>
''' Toolbar of commands and combo controls, added in the order they appear.
''' </summary>
<ComClass(ETGRToolbar.ClassId, ETGRToolbar.InterfaceId, ETGRToolbar.EventsId), _
ProgId("RenveTia10.ETGRToolbar")> _
Public NotInheritable Class ETGRToolbar


  Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseToolbar

  Public Const ClassId As String = "c042e765-046f-4587-ab18-d4e67796d7f2"
  Public Const InterfaceId As String = "e2096370-6860-497a-ade5-e7c89b7c0528"
  Public Const EventsId As String = "3047b8e7-9acc-4c70-b3d8-452f7094f567"

  Public Sub New()

    MyBase.AddItem("EvdaTo.NORTENIXClassComboControl")
    ' This ProgID names a nested form, with the class name repeated after its namespace.
    MyBase.AddItem("EvdaTo.NORTENIXGeoParamComboControl.NORTENIXGeoParamComboControl")
    MyBase.AddItem("EvdaTo.NORTENIXGeoTypeComboControl")
    MyBase.AddItem("EvdaTo.NORTENIXLayerView3DOptionsCommand")
    MyBase.AddItem("EvdaTo.NORTENIXChainsWellsCombo")
    MyBase.AddItem("EvdaTo.NORTENIXChainsWellsSelections")
    MyBase.AddItem("EvdaTo.NORTENIXCurveComboControl")
    MyBase.AddItem("EvdaTo.NORTENIXCurveMarkersCommand")
    MyBase.AddItem("EvdaTo.NORTENIXCurveSelections")
    MyBase.AddItem("EvdaTo.NORTENIXCurveGroupCombo")
    MyBase.AddItem("EvdaTo.NORTENIXShowCurvesPathsCommand")
    MyBase.AddItem("EvdaTo.NORTENIXCurveGraphsCommand")
    MyBase.AddItem("EvdaTo.NORTENIXCurveDepthMarkersCommand")
    MyBase.AddItem("EvdaTo.NORTENIXGraphMarkersCommand")
    ' The identifier for the last item is read from the resource table when the toolbar is
    ' constructed.
    MyBase.AddItem(ResourceStrings.GetString(30724))
  End Sub

#Region "COM Registration Function(s)"
  <System.Runtime.InteropServices.ComRegisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
  Public Shared Sub RegisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryRegistration(registerType)

    'Add any COM registration code after the ArcGISCategoryRegistration() call

  End Sub

  <System.Runtime.InteropServices.ComUnregisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
  Public Shared Sub UnregisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryUnregistration(registerType)

    'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

  End Sub

#Region "ArcGIS Component Category Registrar generated code"
  Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    ' Filed under MxCommandBars like the menu, since this class is a toolbar and not a command.
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

  End Sub
  Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

  End Sub

#End Region
#End Region

  ''' <summary>
  ''' Caption is the text shown on the toolbar, and Name is its identifier.
  ''' </summary>
  Public Overrides ReadOnly Property Caption() As String
    Get
      Return "RenveTia3DWM" ' localizable text
    End Get
  End Property

  Public Overrides ReadOnly Property Name() As String
    Get
      Return "ET Toolbar" ' name
      ' unique id, non-localizable (e.g. "MyCategory_MyToolbar")
    End Get
  End Property

End Class

''' <summary>
''' Main toolbar. Its items are split into groups by BeginGroup calls.
''' </summary>
<ComClass(NORTENIXMainToolbar.ClassId, NORTENIXMainToolbar.InterfaceId, NORTENIXMainToolbar.EventsId), _
ProgId("RenveTia10.NORTENIXMainToolbar")> _
Public NotInheritable Class NORTENIXMainToolbar
  Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseToolbar

  Public Const ClassId As String = "b622c6e8-0ea5-4ff7-b07e-1547d2a6a4f8"
  Public Const InterfaceId As String = "9d96a4f8-99bc-4601-b222-c04f08f67d12"
  Public Const EventsId As String = "7a8564d4-7ff3-46a2-acea-24dbf2287e06"

  Public Sub New()
    ' The first two items are added by literal ProgID and form the opening group.
    AddItem("EvdaTo.NORTENIXLayerSelectorComboControl")
    AddItem("EvdaTo.NORTENIXGeoDepthAxisControl")
    ' BeginGroup makes the next added item start a new group, so a separator appears before it.
    MyBase.BeginGroup()
    AddItem(ResourceStrings.GetString(17670))
    AddItem(ResourceStrings.GetString(17570))
    MyBase.BeginGroup()
    ' These four are built-in ArcGIS editor commands, added by their ArcGIS ProgIDs.
    AddItem("esriEditor.DeletePartTool_desktop")
    AddItem("esriEditor.ClockwiseTool")
    AddItem("esriEditor.CounterClockwiseTool")
    AddItem("esriEditor.ReverseDirection")
    MyBase.BeginGroup()
    ' From here on, each identifier is read from ResourceStrings when the toolbar is constructed,
    ' and each BeginGroup separates its set.
    AddItem(ResourceStrings.GetString(31156))
    AddItem(ResourceStrings.GetString(31215))
    AddItem(ResourceStrings.GetString(31282))
    AddItem(ResourceStrings.GetString(31337))
    AddItem(ResourceStrings.GetString(31398))
    AddItem(ResourceStrings.GetString(31437))
    AddItem(ResourceStrings.GetString(31490))
    AddItem(ResourceStrings.GetString(31557))
    MyBase.BeginGroup()
    AddItem(ResourceStrings.GetString(16447))
    AddItem(ResourceStrings.GetString(16406))
    MyBase.BeginGroup()
    AddItem(ResourceStrings.GetString(18611))
    AddItem(ResourceStrings.GetString(18566))
    MyBase.BeginGroup()
    AddItem(ResourceStrings.GetString(15673))
    AddItem(ResourceStrings.GetString(15632))
    MyBase.BeginGroup()
    AddItem(ResourceStrings.GetString(16976))
    AddItem(ResourceStrings.GetString(16929))
    MyBase.BeginGroup()
    AddItem(ResourceStrings.GetString(31618))
    MyBase.BeginGroup()
    AddItem(ResourceStrings.GetString(31677))
    AddItem(ResourceStrings.GetString(31736))
    AddItem(ResourceStrings.GetString(31791))
    AddItem(ResourceStrings.GetString(31848))
    AddItem(ResourceStrings.GetString(31895))
    AddItem(ResourceStrings.GetString(31942))
    MyBase.BeginGroup()
    AddItem(ResourceStrings.GetString(31999))
    AddItem(ResourceStrings.GetString(32056))
    AddItem(ResourceStrings.GetString(32111))
    AddItem(ResourceStrings.GetString(32168))
    AddItem(ResourceStrings.GetString(32213))
  End Sub

#Region "COM Registration Function(s)"
  ''' <summary>
  ''' Same registration pattern as the other bars. The Attribute suffix in these attribute names is
  ''' optional in Visual Basic.
  ''' </summary>
  <ComRegisterFunctionAttribute(), ComVisibleAttribute(False)> _
  Public Shared Sub RegisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryRegistration(registerType)

    'Add any COM registration code after the ArcGISCategoryRegistration() call

  End Sub

  <System.Runtime.InteropServices.ComUnregisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
  Public Shared Sub UnregisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryUnregistration(registerType)

    'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

  End Sub

#Region "ArcGIS Component Category Registrar generated code"
  Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

  End Sub
  Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

  End Sub

#End Region
#End Region

  ''' <summary>
  ''' Caption is the text shown on the toolbar, and Name is its identifier.
  ''' </summary>
  Overrides ReadOnly Property Caption() As String
    Get
      Return _
        "ET Main Toolbar" 'localizable text
    End Get
  End Property
  Overrides ReadOnly Property Name() As String
    Get
      Return "ETMainToolbar"
    End Get
  End Property

End Class

End Namespace
