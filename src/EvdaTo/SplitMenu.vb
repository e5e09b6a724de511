Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices

Namespace EvdaTo
  ''' <summary>
  ''' Menu that groups the splitting and platform tools.
  ''' </summary>
  <ComClass(SplitMenu.ClassId, SplitMenu.InterfaceId, SplitMenu.EventsId), _
   ProgId("RenveTia10.SplitMenu")> _
  Public NotInheritable Class SplitMenu
    Inherits BaseMenu

    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As System.Type)
      ' Required for ArcGIS Component Category Registrar support
      ArcGISCategoryRegistration(registerType)
    End Sub
    ''' <summary>
    ''' This must mirror the registration so that unregistering removes the category entry.
    ''' </summary>
    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As System.Type)
      ' Required for ArcGIS Component Category Registrar support
      ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' Menus register under the ArcMap CommandBars category rather than Commands, so ArcMap treats
    ''' the class as a menu.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As System.Type)
      Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
      MxCommandBars.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As System.Type)
      ' This yields HKEY_CLASSES_ROOT\CLSID\{cfe52532-b807-45c5-b6db-93612ebbd797}.
      Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
      MxCommandBars.Unregister(regKey)
    End Sub

#Region "COM GUIDs"
    ' These GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "cfe52532-b807-45c5-b6db-93612ebbd797"
    Public Const InterfaceId As String = "a2a5ec4a-45e8-47b4-adca-bd91faf51519"
    Public Const EventsId As String = "9b17ee53-a286-4c1b-854d-10e429ef6983"
#End Region

    ''' <summary>
    ''' Items appear in the order added: the three splitters first, then the two platform tools.
    ''' Each is named by a GUID string from resources.
    ''' </summary>
    Public Sub New()
      'Item library
      MyBase.AddItem(My.Resources.nortenix_CmdSplitPoint_guid) '" Point Splitter Tool"
      MyBase.AddItem(My.Resources.nortenix_CmdSplitMiddle_guid) '" Middle Splitter Tool"
      MyBase.AddItem(My.Resources.nortenix_CmdSplitVertex_guid) '" Vertex Splitter Tool"
      MyBase.AddItem(My.Resources.nortenix_CmdPlatformMarker_guid) '" Platform Marker Tool"
      MyBase.AddItem(My.Resources.nortenix_PlatfConverterCmd_guid) '" Platform Converter Tool"
    End Sub

#Region "Menu Hooks"
    Public Overrides ReadOnly Property Caption() As String
      Get
        Return ""
      End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
      Get
        Return My.Resources.nortenix_GeoTools_MenuName
      End Get
    End Property

#End Region

  End Class
End Namespace
