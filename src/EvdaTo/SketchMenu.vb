' Defines an ArcMap menu exposed to COM, fills it with entries and hooks COM registration so the
' menu is also entered into the ArcMap command-bar category. RegisterFunction and
' UnregisterFunction run during COM registration and unregistration of the assembly. Each builds
' the class's CLSID registry key path from the type GUID and passes it to MxCommandBars. The
' constructor adds entries by identifier string, and the order of those AddItem calls is the order
' of the entries in the menu.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI


Namespace EvdaTo
''' <summary>
''' COM-visible menu that the tool commands locate on the "EvdaTo" toolbar through the ProgID
''' string "EvdaTo.SketchMenu". They use its index as their insertion point.
''' </summary>
<ComClass("2a36de5d-4428-4a89-8cf9-16d3bf60dc02", "b38a6ac3-006d-4303-a3bd-3864e95522da", "982f4824-5f87-4ccd-a66e-fd92e7bd6ea9"), _
ProgId("RenveTia10.SketchMenu")> _
Public NotInheritable Class SketchMenu
    Inherits BaseMenu

#Region "COM GUIDs"
    ''' <summary>
    ''' These must equal the three ComClass arguments in the same order (class, interface, events
    ''' GUID); changing one of them alone splits the COM identity of the class.
    ''' </summary>
    Public Const ClassId As String = "2a36de5d-4428-4a89-8cf9-16d3bf60dc02"
    Public Const InterfaceId As String = "b38a6ac3-006d-4303-a3bd-3864e95522da"
    Public Const EventsId As String = "982f4824-5f87-4ccd-a66e-fd92e7bd6ea9"
#End Region

    '
    ' Registration for ArcGIS Menu Category
    '

#Region "ArcGIS Component Category Registration"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and receives the type being registered;
    ''' ComVisible(False) keeps this helper out of the class's COM interface.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces in the format string emit literal braces, so the GUID
        ' 2a36de5d-4428-4a89-8cf9-16d3bf60dc02 yields
        ' HKEY_CLASSES_ROOT\CLSID\{2a36de5d-4428-4a89-8cf9-16d3bf60dc02}, the key form the
        ' category helpers take.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' MxCommandBars is the ArcMap category for menus and toolbars; the command classes beside
        ' this one register with MxCommands instead.
        MxCommandBars.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Unregistration must use the same key and the same category as registration, or the
        ' category entry stays behind.
        MxCommandBars.Unregister(regKey)
    End Sub

#End Region
    ''' <summary>
    ''' An empty caption leaves the menu without a text label.
    ''' </summary>
    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "" 'localizable text
        End Get
    End Property
    ''' <summary>
    ''' The name is assembled with Chr, which maps codes above 127 through the current ANSI code
    ''' page, so the resulting characters depend on the system's code page; any code comparing names
    ''' must build them the same way.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return CStr(Chr(136) & Chr(47) & Chr(192) & Chr(224) & Chr(84) & Chr(230) & Chr(135) & Chr(43) & Chr(72) & Chr(71) & Chr(163) & Chr(27) & Chr(83) & Chr(120) & Chr(181) & Chr(16) & Chr(77) & Chr(55)) 'unique id, non-localizable 
        End Get
    End Property

    Public Sub New()
        MyBase.New()

        ' Each AddItem call appends one entry identified by the given string, after the entries
        ' added before it.
        AddItem(CStr(Chr(136) & Chr(47) & Chr(192) & Chr(224) & Chr(84) & Chr(200) & Chr(210) & Chr(111) & Chr(67) & Chr(64) & Chr(160) & Chr(29) & Chr(95) & Chr(74) & Chr(171) & Chr(22) & Chr(65) & Chr(44) & Chr(123) & Chr(39) & Chr(166) & Chr(116) & Chr(254) & Chr(40)))
        ' This string is built from exactly the same character codes as the one Name returns.
        AddItem(CStr(Chr(136) & Chr(47) & Chr(192) & Chr(224) & Chr(84) & Chr(230) & Chr(135) & Chr(43) & Chr(72) & Chr(71) & Chr(163) & Chr(27) & Chr(83) & Chr(120) & Chr(181) & Chr(16) & Chr(77) & Chr(55)))
        ' This entry and the one two calls further down are built from identical character codes,
        ' and so are the next entry and the last one.
        AddItem(CStr(Chr(136) & Chr(47) & Chr(192) & Chr(224) & Chr(84) & Chr(233) & Chr(134) & Chr(42) & Chr(72) & Chr(71) & Chr(163) & Chr(27) & Chr(83) & Chr(120) & Chr(181) & Chr(16) & Chr(77) & Chr(55)) & Chr(141) & Chr(47) & Chr(192) & Chr(224) & Chr(84) & Chr(206) & Chr(208) & Chr(111) & Chr(67) & Chr(64) & Chr(160) & Chr(29) & Chr(95) & Chr(74) & Chr(171) & Chr(22) & Chr(65) & Chr(44) & Chr(123) & Chr(39) & Chr(166) & Chr(116) & Chr(254) & Chr(40))
        AddItem(CStr(Chr(136) & Chr(47) & Chr(192) & Chr(224) & Chr(84) & Chr(233) & Chr(134) & Chr(42) & Chr(72) & Chr(71) & Chr(163) & Chr(27) & Chr(83) & Chr(120) & Chr(181) & Chr(16) & Chr(77) & Chr(55)) & Chr(141) & Chr(47) & Chr(192) & Chr(224) & Chr(84) & Chr(206) & Chr(208) & Chr(111) & Chr(67) & Chr(64) & Chr(160) & Chr(29) & Chr(95) & Chr(74) & Chr(178) & Chr(7) & Chr(65) & Chr(44) & Chr(123) & Chr(39) & Chr(166) & Chr(116) & Chr(254) & Chr(40))
        AddItem(CStr(Chr(136) & Chr(47) & Chr(192) & Chr(224) & Chr(84) & Chr(233) & Chr(134) & Chr(42) & Chr(72) & Chr(71) & Chr(163) & Chr(27) & Chr(83) & Chr(120) & Chr(181) & Chr(16) & Chr(77) & Chr(55)) & Chr(141) & Chr(47) & Chr(192) & Chr(224) & Chr(84) & Chr(206) & Chr(208) & Chr(111) & Chr(67) & Chr(64) & Chr(160) & Chr(29) & Chr(95) & Chr(74) & Chr(171) & Chr(22) & Chr(65) & Chr(44) & Chr(123) & Chr(39) & Chr(166) & Chr(116) & Chr(254) & Chr(40))
        AddItem(CStr(Chr(136) & Chr(47) & Chr(192) & Chr(224) & Chr(84) & Chr(233) & Chr(134) & Chr(42) & Chr(72) & Chr(71) & Chr(163) & Chr(27) & Chr(83) & Chr(120) & Chr(181) & Chr(16) & Chr(77) & Chr(55)) & Chr(141) & Chr(47) & Chr(192) & Chr(224) & Chr(84) & Chr(206) & Chr(208) & Chr(111) & Chr(67) & Chr(64) & Chr(160) & Chr(29) & Chr(95) & Chr(74) & Chr(178) & Chr(7) & Chr(65) & Chr(44) & Chr(123) & Chr(39) & Chr(166) & Chr(116) & Chr(254) & Chr(40))
    End Sub

End Class
End Namespace
