' Builds an ArcMap menu that holds four existing commands, named by strings, and registers itself
' with ArcMap as a command bar. COM registration and unregistration both work on the class GUID
' key.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace EvdaTo
<ComClass(SelMenu.ClassId, SelMenu.InterfaceId, SelMenu.EventsId), _
ProgId("RenveTia10.SelMenu")> _
Public NotInheritable Class SelMenu : Inherits BaseMenu

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        Register(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        Unregister(registerType)
    End Sub

    Private Shared Sub Register(ByVal registerType As Type)
        ' Doubled braces are literal braces, so this gives
        ' "HKEY_CLASSES_ROOT\CLSID\{e6b78a19-d400-4759-9d17-9155aa2de6af}".
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)

        ' MxCommandBars, not MxCommands, lists this class as a menu rather than a button.
        MxCommandBars.Register(sKey)
    End Sub
    Private Shared Sub Unregister(ByVal registerType As Type)
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)

        MxCommandBars.Unregister(sKey)
    End Sub
#End Region

    Public Const ClassId As String = "e6b78a19-d400-4759-9d17-9155aa2de6af"
    Public Const InterfaceId As String = "9418941f-52df-4d78-a3f2-e97d71f3bb2f"
    Public Const EventsId As String = "4ffbaf00-4f69-4781-b488-ad359b9b8614"

    Public Sub New()
        ' Items show in the order they are added. Each string must match a command's name, for
        ' example selCircle's "ObnoTix_select_circle".
        AddItem("ObnoTix_edit_singleSubTypeMexmenu1")

        AddItem("ObnoTix_edit_tools_c_Circle1")

        AddItem("ObnoTix_EditTools_mexmenu1")
        AddItem("ObnoTix_select_circle")


    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get

            Return ""
        End Get
    End Property
    Public Overrides ReadOnly Property Name() As String
        Get

            ' ArcMap identifies this menu by this name, since the caption is empty.
            Return "ObnoTix_Edit_selectors"
        End Get
    End Property


End Class
End Namespace
