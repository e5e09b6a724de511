' An ArcMap command that, when clicked, rearranges a named command bar: it removes three related
' items, inserts one of them at the position of an anchor item, and makes it the current tool.
' OnCreate stores the ArcMap application in a shared session and enables the command only for an
' ArcMap hook. OnClick reads the application back from that session, so OnCreate must run first.
' COM registration files the class under ArcMap's command category using a key built from its
' GUID, and the constructor supplies the caption, tooltip, name and bitmap from resources.
Imports System.Runtime.InteropServices

Namespace EvdaTo
<ComClass(offSingle.ClassId, offSingle.InterfaceId, offSingle.EventsId), _
ProgId("RenveTia10.offSingle")> _
Public NotInheritable Class offSingle
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "fcfc4d28-04ec-49be-8f68-83f564890661"
    Public Const InterfaceId As String = "9378049e-d59a-4ffe-9b69-a2dbe91c6fc6"
    Public Const EventsId As String = "b8363ce4-ea46-4277-a304-c849cee00179"
#End Region

#Region "Component Category Registration"

    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' Resource string 1 is used as a format with the GUID filling its placeholder. The unregister
    ''' path formats the same string, so the two keys match.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim sKey As String = String.Format(Support.ResourceStrings.GetString(1), registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(sKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format(Support.ResourceStrings.GetString(1), registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(sKey)
    End Sub
#End Region

    Public Sub New()
        MyBase.New()

        ' The framework reads these base fields to display the command. The message and the
        ' tooltip share one resource string.
        MyBase.m_category = Support.ResourceStrings.GetString(71)
        MyBase.m_caption = Support.ResourceStrings.GetString(16883)
        MyBase.m_message = Support.ResourceStrings.GetString(16637)
        MyBase.m_toolTip = Support.ResourceStrings.GetString(16637)
        MyBase.m_name = Support.ResourceStrings.GetString(16910) '([AppCode].[ClassName])
        MyBase.m_checked = False
        MyBase.m_bitmap = Support.ImageResources.offset_single1
    End Sub

    ''' <summary>
    ''' A hook that is not an ArcMap application disables the command, so the framework shows it as
    ''' unavailable outside ArcMap.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' The hook is shared through the session and read back in OnClick. A null hook changes
            ' nothing.
            'Disable if it is not ArcMap
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                Support.MapSession.MxApplication = CType(hook, ESRI.ArcGIS.ArcMapUI.IMxApplication)
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each click deletes any existing copies of the three items before adding one, so repeated
    ''' clicks do not stack duplicates of the inserted item.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim step1 As Long

        Dim pUID As New ESRI.ArcGIS.esriSystem.UID
        Dim pCommandBar As ESRI.ArcGIS.Framework.ICommandBar

        Dim pCommandItem As ESRI.ArcGIS.Framework.ICommandItem
        Dim pCommandItemBar As ESRI.ArcGIS.Framework.ICommandBar
        Dim pCommandItemIndex As Long
        Dim pCommandItem_New As ESRI.ArcGIS.Framework.ICommandItem

        Dim pApplication As ESRI.ArcGIS.Framework.IApplication

        Try
            ' step1 stays 1 for the whole method, so every error message reports step 1.
            step1 = 1
            ' If the session holds no application yet, reading Document throws and the Catch
            ' reports it.
            pApplication = Support.MapSession.MxApplication
            Dim pDoc As ESRI.ArcGIS.Framework.IDocument

            pDoc = pApplication.Document
            pCommandBar = pDoc.CommandBars.Find(Support.ResourceStrings.GetString(15601), False, False)

            ' If the command bar is not found then don't try to delete
            If pCommandBar Is Nothing Then Exit Sub

            Dim pCmdUID_dissolve_Baseline As ESRI.ArcGIS.esriSystem.IUID
            pCmdUID_dissolve_Baseline = New ESRI.ArcGIS.esriSystem.UID
            pCmdUID_dissolve_Baseline.Value = Support.ResourceStrings.GetString(16406)

            Dim pCmdUID_offset_single As ESRI.ArcGIS.esriSystem.IUID
            pCmdUID_offset_single = New ESRI.ArcGIS.esriSystem.UID
            pCmdUID_offset_single.Value = Support.ResourceStrings.GetString(16447)

            Dim pCmdUID_offset_double As ESRI.ArcGIS.esriSystem.IUID
            pCmdUID_offset_double = New ESRI.ArcGIS.esriSystem.UID
            pCmdUID_offset_double.Value = Support.ResourceStrings.GetString(16502)

            Dim pCmdUID_offset_multi As ESRI.ArcGIS.esriSystem.IUID
            pCmdUID_offset_multi = New ESRI.ArcGIS.esriSystem.UID
            pCmdUID_offset_multi.Value = Support.ResourceStrings.GetString(16557)

            ' Without the anchor there is no insertion point, so the bar is left untouched.
            If pCommandBar.Find(pCmdUID_dissolve_Baseline, False) Is Nothing Then Exit Sub

            'Find and Remove existing items
            pCommandItem = pCommandBar.Find(pCmdUID_offset_single, False)
            If Not pCommandItem Is Nothing Then
                pCommandItem.Delete()
            End If

            pCommandItem = pCommandBar.Find(pCmdUID_offset_double, False)
            If Not pCommandItem Is Nothing Then
                pCommandItem.Delete()
            End If

            pCommandItem = pCommandBar.Find(pCmdUID_offset_multi, False)
            If Not pCommandItem Is Nothing Then
                pCommandItem.Delete()
            End If
            ' Refresh the command bar
            pCommandItem_New = pCommandBar
            pCommandItem_New.Refresh()

            'Find dissolve_Baseline
            pCommandItemBar = TryCast(pCommandBar.Find(pCmdUID_dissolve_Baseline, False), ESRI.ArcGIS.Framework.ICommandBar)
            ' Worked example: the bar [X, anchor, single, double] loses single and double, which
            ' leaves the anchor at index 1. Add at index 1 then gives [X, single, anchor].
            pCommandItem = pCommandBar.Find(pCmdUID_dissolve_Baseline, False)
            ' The index is read after the deletions, so it is the anchor's current slot. The
            ' anchor was confirmed present before the deletions.
            pCommandItemIndex = pCommandItem.Index

            'Add the command item to the command bar
            pCommandItem_New = pCommandBar.Add(pCmdUID_offset_single, CObj(pCommandItemIndex))

            ' Find the command item that was added
            pCommandItem = pCommandBar.Find(pCmdUID_offset_single, False)
            ' If the added item cannot be found, the group flag, the tool change and the final
            ' refresh are all skipped.
            If pCommandItem Is Nothing Then Exit Sub
            ' Group marks the new item as starting a group, so a separator is drawn before it.
            pCommandItem.Group = True

            ' Set the command item as the current tool
            pApplication.CurrentTool = pCommandItem

            ' Refresh the command bar
            pCommandItem_New = pCommandBar
            pCommandItem_New.Refresh()

        Catch Exception As System.Exception
            ' The message joins the caught error's description, resource string 15997 and the step
            ' number.
            MsgBox(Err.Description & Support.ResourceStrings.GetString(15997) & step1)
        End Try
    End Sub

End Class
End Namespace
