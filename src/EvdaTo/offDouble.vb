Imports System.Runtime.InteropServices

Namespace EvdaTo
''' <summary>
''' ArcMap command that clears the offset tool slots on the bar named by resource 15601, inserts one
''' item in front of the anchor item and makes that item the current tool.
''' </summary>
<ComClass(offDouble.ClassId, offDouble.InterfaceId, offDouble.EventsId), _
ProgId("RenveTia10.offDouble")> _
Public NotInheritable Class offDouble
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs fix the COM identity of the class, and the category key below is built from it.
    ''' </summary>
    Public Const ClassId As String = "4f483770-aea8-4f29-a6c7-193e6811a728"
    Public Const InterfaceId As String = "ad299cc6-e396-42e8-bcfb-dc4f1446ec81"
    Public Const EventsId As String = "93bf445c-a1cd-4d3d-82ea-c85680337299"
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
        ' The key is resource string 1 with the type GUID substituted. Unregistration builds it
        ' the same way, otherwise the MxCommands entry stays behind.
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
        MyBase.m_caption = Support.ResourceStrings.GetString(16610)
        MyBase.m_message = Support.ResourceStrings.GetString(16637)
        MyBase.m_toolTip = Support.ResourceStrings.GetString(16637)
        MyBase.m_name = Support.ResourceStrings.GetString(16674) '([AppCode].[ClassName])
        MyBase.m_checked = False
        MyBase.m_bitmap = Support.ImageResources.offset_multi1
    End Sub

#Region "Overridden Class Methods"

        ''' <summary>
        ''' Occurs when this command is created
        ''' </summary>
        ''' <param name="hook">Instance of the application</param>
        Public Overrides Sub OnCreate(ByVal hook As Object)
            If (Not hook Is Nothing) Then
                ' The hook is stored in the shared session, so OnClick uses whichever application
                ' was stored last. A null hook leaves both the session and m_enabled untouched.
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
        ''' Occurs when this command is clicked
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
                ' Any failure is reported with this step number appended to the message.
                step1 = 1
                pApplication = Support.MapSession.MxApplication
                Dim pDoc As ESRI.ArcGIS.Framework.IDocument

                pDoc = pApplication.Document
                pCommandBar = pDoc.CommandBars.Find(Support.ResourceStrings.GetString(15601), False, False)

                ' If the command bar is not found then don't try to delete
                If pCommandBar Is Nothing Then Exit Sub

                Dim pCmdUID_dissolve_Baseline As ESRI.ArcGIS.esriSystem.IUID
                pCmdUID_dissolve_Baseline = New ESRI.ArcGIS.esriSystem.UID
                ' Each UID value comes from the resource table, so the tool a variable stands for
                ' is set there and not by the variable name. The item inserted below is the one
                ' built from resource 16502.
                pCmdUID_dissolve_Baseline.Value = Support.ResourceStrings.GetString(16406)


                Dim pCmdUID_offset_double As ESRI.ArcGIS.esriSystem.IUID
                pCmdUID_offset_double = New ESRI.ArcGIS.esriSystem.UID
                pCmdUID_offset_double.Value = Support.ResourceStrings.GetString(16447)

                Dim pCmdUID_offset_multi As ESRI.ArcGIS.esriSystem.IUID
                pCmdUID_offset_multi = New ESRI.ArcGIS.esriSystem.UID
                pCmdUID_offset_multi.Value = Support.ResourceStrings.GetString(16502)

                Dim pCmdUID_offset_single As ESRI.ArcGIS.esriSystem.IUID
                pCmdUID_offset_single = New ESRI.ArcGIS.esriSystem.UID
                pCmdUID_offset_single.Value = Support.ResourceStrings.GetString(16557)

                If pCommandBar.Find(pCmdUID_dissolve_Baseline, False) Is Nothing Then Exit Sub

                'Find and Remove existing items
                pCommandItem = pCommandBar.Find(pCmdUID_offset_double, False)
                ' All three offset items are removed before one is inserted. The bar then holds at
                ' most one of them, and repeated clicks do not stack copies.
                If Not pCommandItem Is Nothing Then
                    pCommandItem.Delete()
                End If

                pCommandItem = pCommandBar.Find(pCmdUID_offset_multi, False)
                If Not pCommandItem Is Nothing Then
                    pCommandItem.Delete()
                End If

                pCommandItem = pCommandBar.Find(pCmdUID_offset_single, False)
                If Not pCommandItem Is Nothing Then
                    pCommandItem.Delete()
                End If
                ' Refresh the command bar
                pCommandItem_New = pCommandBar
                ' The bar object also implements ICommandItem, so Refresh is called through that
                ' interface.
                pCommandItem_New.Refresh()

                'Find dissolve_Baseline
                pCommandItemBar = TryCast(pCommandBar.Find(pCmdUID_dissolve_Baseline, False), ESRI.ArcGIS.Framework.ICommandBar)
                pCommandItem = pCommandBar.Find(pCmdUID_dissolve_Baseline, False)
                ' The anchor index is read after the deletions, so it already reflects the
                ' positions they shifted. The anchor was confirmed present before the deletions.
                pCommandItemIndex = pCommandItem.Index

                'Add the command item to the command bar
                pCommandItem_New = pCommandBar.Add(pCmdUID_offset_multi, CObj(pCommandItemIndex))

                ' Find the command item that was added
                pCommandItem = pCommandBar.Find(pCmdUID_offset_multi, False)
                ' Finding the item again confirms the insert took effect. Exiting here keeps
                ' Nothing from becoming the current tool.
                If pCommandItem Is Nothing Then Exit Sub
                ' Group starts a new group at this item, so a separator sets it apart from the
                ' anchor's group.
                pCommandItem.Group = True

                ' Set the command item as the current tool
                pApplication.CurrentTool = pCommandItem

                ' Refresh the command bar
                pCommandItem_New = pCommandBar
                pCommandItem_New.Refresh()

            Catch Exception As System.Exception
                ' Inside a Catch block the VB Err object holds the same exception. Its Description
                ' is shown, followed by resource 15997 and the step number.
                MsgBox(Err.Description & Support.ResourceStrings.GetString(15997) & step1)
            End Try
        End Sub

#End Region
End Class
End Namespace
