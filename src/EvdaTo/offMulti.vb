Imports System.Runtime.InteropServices

Namespace EvdaTo
''' <summary>
''' ArcMap command that replaces any offset item on the bar named by resource 15601 with the item
''' from resource 16557 and selects it as the current tool.
''' </summary>
<ComClass(offMulti.ClassId, offMulti.InterfaceId, offMulti.EventsId), _
ProgId("RenveTia10.offMulti")> _
Public NotInheritable Class offMulti
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "50124e64-151d-4a42-8c69-68075a3f7008"
    Public Const InterfaceId As String = "04fec3b3-dccd-4f9c-b5e9-df493647e14c"
    Public Const EventsId As String = "c4d0dec4-a576-4414-8447-a8075494bea0"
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

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Resource string 1 is a format with the type GUID substituted. Register and unregister
        ' build the same key.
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

        MyBase.m_category = Support.ResourceStrings.GetString(71)
        MyBase.m_caption = Support.ResourceStrings.GetString(16841)
        MyBase.m_message = Support.ResourceStrings.GetString(16637)
        MyBase.m_toolTip = Support.ResourceStrings.GetString(16637)
        MyBase.m_name = Support.ResourceStrings.GetString(16866) '([AppCode].[ClassName])
        MyBase.m_checked = False
        MyBase.m_bitmap = Support.ImageResources.offset_multi
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If (Not hook Is Nothing) Then
            ' The shared session keeps this hook for OnClick. A null hook skips both the session
            ' update and the enabled flag.
            'Disable if it is not ArcMap
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                Support.MapSession.MxApplication = CType(hook, ESRI.ArcGIS.ArcMapUI.IMxApplication)
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If
    End Sub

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
            ' The message shown on failure ends with this value.
            step1 = 1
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
            ' The UID values come from resources. Here 16447, 16502 and 16557 are bound to other
            ' variable names than in the double-offset command, and the item added is the one from
            ' 16557.
            pCmdUID_offset_multi.Value = Support.ResourceStrings.GetString(16557)

            If pCommandBar.Find(pCmdUID_dissolve_Baseline, False) Is Nothing Then Exit Sub

            'Find and Remove existing items
            pCommandItem = pCommandBar.Find(pCmdUID_offset_single, False)
            ' Deleting every offset item first keeps only one of them on the bar after each click.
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
            ' The command bar is refreshed through its ICommandItem interface.
            pCommandItem_New.Refresh()

            'Find dissolve_Baseline
            pCommandItemBar = TryCast(pCommandBar.Find(pCmdUID_dissolve_Baseline, False), ESRI.ArcGIS.Framework.ICommandBar)
            pCommandItem = pCommandBar.Find(pCmdUID_dissolve_Baseline, False)
            ' The index is taken after the deletions because those can shift the anchor's
            ' position. The anchor was confirmed present before the deletions.
            pCommandItemIndex = pCommandItem.Index

            'Add the command item to the command bar
            pCommandItem_New = pCommandBar.Add(pCmdUID_offset_multi, CObj(pCommandItemIndex))

            ' Find the command item that was added
            pCommandItem = pCommandBar.Find(pCmdUID_offset_multi, False)
            ' If the added item cannot be found, the method stops before it changes the current
            ' tool.
            If pCommandItem Is Nothing Then Exit Sub
            ' Marks the inserted item as the start of a group on the bar.
            pCommandItem.Group = True

            ' Set the command item as the current tool
            pApplication.CurrentTool = pCommandItem

            ' Refresh the command bar
            pCommandItem_New = pCommandBar
            pCommandItem_New.Refresh()

        Catch Exception As System.Exception
            ' Err mirrors the caught exception, so its Description gives the failure text.
            MsgBox(Err.Description & Support.ResourceStrings.GetString(15997) & step1)
        End Try
    End Sub

End Class
End Namespace
