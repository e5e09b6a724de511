' An ArcMap command that, when clicked, clears six items from a named command bar and reinserts
' its own item at the position of a main-menu anchor, marking it as a group start and the current
' tool. OnCreate keeps the ArcMap application in a shared session, and OnClick depends on that
' session being filled first. The class registers in ArcMap's command category under a key
' formatted from its GUID, and its constructor loads display text and a bitmap from resources.
' step1 records how far OnClick got, so an error message can tell setup failures from failures
' while editing the bar.
Imports System.Runtime.InteropServices

Namespace EvdaTo
<ComClass(s_circle.ClassId, s_circle.InterfaceId, s_circle.EventsId), _
ProgId("RenveTia10.s_circle")> _
Public NotInheritable Class s_circle
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "9c1aff5c-0a66-45b7-a144-47c184676375"
    Public Const InterfaceId As String = "f77b0fbc-2459-4611-9a1f-9d2e489d5fda"
    Public Const EventsId As String = "60243422-280d-439a-aa48-5555e14097aa"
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
    ''' This method and the unregister method both format resource string 1 with the type's GUID, so
    ''' registration and removal target the same key.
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
    ''' <summary>
    ''' The category resource is the same one the other commands in this namespace use, which groups
    ''' them together in ArcMap's customize list.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' The message and the tooltip share one resource string, and the bitmap comes from the
        ' image resources.
        MyBase.m_category = Support.ResourceStrings.GetString(71)
        MyBase.m_caption = Support.ResourceStrings.GetString(17306)
        MyBase.m_message = Support.ResourceStrings.GetString(16004)
        MyBase.m_toolTip = Support.ResourceStrings.GetString(16004)
        MyBase.m_name = Support.ResourceStrings.GetString(17333) '([AppCode].[ClassName])
        MyBase.m_checked = False
        MyBase.m_bitmap = Support.ImageResources.circle_poly1
    End Sub

#Region "Overridden Class Methods"

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' Only an ArcMap application hook enables the command. Any other non-null hook disables
        ' it.
        If (Not hook Is Nothing) Then
            ' The hook is stored in the shared session that OnClick reads. A null hook leaves the
            ' session and the enabled flag as they were.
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
        ' step1 is 1 during setup and lookups and becomes 2 once the anchor is confirmed, so an
        ' error message shows which phase failed.
        Dim step1 As Long

        Dim pUID As New ESRI.ArcGIS.esriSystem.UID
        Dim pCommandBar As ESRI.ArcGIS.Framework.ICommandBar

        Dim pCommandItem As ESRI.ArcGIS.Framework.ICommandItem
        Dim pCommandItemBar As ESRI.ArcGIS.Framework.ICommandBar
        Dim pCommandItemIndex As Long
        Dim pCommandItem_New As ESRI.ArcGIS.Framework.ICommandItem

        Dim pApplication As ESRI.ArcGIS.Framework.IApplication

        Try
            step1 = 1
            ' An empty session makes the Document read throw, and the Catch reports this with step
            ' 1.
            pApplication = Support.MapSession.MxApplication
            Dim pDoc As ESRI.ArcGIS.Framework.IDocument

            pDoc = pApplication.Document
            ' A bar that cannot be found ends the click with no message.
            pCommandBar = pDoc.CommandBars.Find(Support.ResourceStrings.GetString(15601), False, False)

            ' If the command bar is not found then don't try to delete
            If pCommandBar Is Nothing Then Exit Sub

            Dim pCmdUID_Main_Menu As ESRI.ArcGIS.esriSystem.IUID
            pCmdUID_Main_Menu = New ESRI.ArcGIS.esriSystem.UID
            pCmdUID_Main_Menu.Value = Support.ResourceStrings.GetString(16929)

            Dim pCmdUID_circle_at_point As ESRI.ArcGIS.esriSystem.IUID
            pCmdUID_circle_at_point = New ESRI.ArcGIS.esriSystem.UID
            pCmdUID_circle_at_point.Value = Support.ResourceStrings.GetString(16976)

            Dim pCmdUID_circle_along_line As ESRI.ArcGIS.esriSystem.IUID
            pCmdUID_circle_along_line = New ESRI.ArcGIS.esriSystem.UID
            pCmdUID_circle_along_line.Value = Support.ResourceStrings.GetString(17031)

            Dim pCmdUID_circles_at_vertices As ESRI.ArcGIS.esriSystem.IUID
            pCmdUID_circles_at_vertices = New ESRI.ArcGIS.esriSystem.UID
            pCmdUID_circles_at_vertices.Value = Support.ResourceStrings.GetString(17084)

            Dim pCmdUID_s_circle As ESRI.ArcGIS.esriSystem.IUID
            pCmdUID_s_circle = New ESRI.ArcGIS.esriSystem.UID
            pCmdUID_s_circle.Value = Support.ResourceStrings.GetString(17135)

            Dim pCmdUID_cir2pts As ESRI.ArcGIS.esriSystem.IUID
            pCmdUID_cir2pts = New ESRI.ArcGIS.esriSystem.UID
            pCmdUID_cir2pts.Value = Support.ResourceStrings.GetString(17186)

            Dim pCmdUID_Main_Menu_Circle_tools As ESRI.ArcGIS.esriSystem.IUID
            pCmdUID_Main_Menu_Circle_tools = New ESRI.ArcGIS.esriSystem.UID
            pCmdUID_Main_Menu_Circle_tools.Value = Support.ResourceStrings.GetString(17247)

            ' If the anchor is absent, nothing is deleted or added.
            If pCommandBar.Find(pCmdUID_Main_Menu, False) Is Nothing Then Exit Sub

            step1 = 2
            pCommandItem = pCommandBar.Find(pCmdUID_circle_at_point, False)
            If Not pCommandItem Is Nothing Then
                pCommandItem.Delete()
            End If

            pCommandItem = pCommandBar.Find(pCmdUID_circle_along_line, False)
            If Not pCommandItem Is Nothing Then
                pCommandItem.Delete()
            End If

            pCommandItem = pCommandBar.Find(pCmdUID_circles_at_vertices, False)
            If Not pCommandItem Is Nothing Then
                pCommandItem.Delete()
            End If

            ' The item this command inserts is deleted as well, so repeated clicks do not stack
            ' copies of it.
            pCommandItem = pCommandBar.Find(pCmdUID_s_circle, False)
            If Not pCommandItem Is Nothing Then
                pCommandItem.Delete()
            End If

            pCommandItem = pCommandBar.Find(pCmdUID_cir2pts, False)
            If Not pCommandItem Is Nothing Then
                pCommandItem.Delete()
            End If

            pCommandItem = pCommandBar.Find(pCmdUID_Main_Menu_Circle_tools, False)
            If Not pCommandItem Is Nothing Then
                pCommandItem.Delete()
            End If
            ' Refresh the command bar
            pCommandItem_New = pCommandBar
            pCommandItem_New.Refresh()

            'Find Main_Menu
            pCommandItemBar = TryCast(pCommandBar.Find(pCmdUID_Main_Menu, False), ESRI.ArcGIS.Framework.ICommandBar)
            ' Worked example: the bar [at_point, anchor, s_circle] loses at_point and s_circle,
            ' which moves the anchor from index 1 to 0. Add at index 0 then gives [s_circle,
            ' anchor].
            pCommandItem = pCommandBar.Find(pCmdUID_Main_Menu, False)
            ' The anchor index is read after the deletions, so it reflects their shifts. The
            ' anchor was confirmed present before the deletions.
            pCommandItemIndex = pCommandItem.Index


            'Add the command item to the command bar
            pCommandItem_New = pCommandBar.Add(pCmdUID_s_circle, CObj(pCommandItemIndex))

            ' Find the command item that was added
            pCommandItem = pCommandBar.Find(pCmdUID_s_circle, False)
            ' When the inserted item cannot be found, the method leaves without setting the group
            ' flag, the current tool or the final refresh.
            If pCommandItem Is Nothing Then Exit Sub
            ' Starting a group draws a separator ahead of the inserted item.
            pCommandItem.Group = True

            ' Set the command item as the current tool
            pApplication.CurrentTool = pCommandItem

            ' Refresh the command bar
            pCommandItem_New = pCommandBar
            ' The final refresh redraws the bar with the inserted item in place.
            pCommandItem_New.Refresh()

        Catch Exception As System.Exception
            ' The message joins the caught error's description, resource string 15997 and the step
            ' value. For example, a failing Delete shows the description followed by 2.
            MsgBox(Err.Description & Support.ResourceStrings.GetString(15997) & step1)
        End Try
    End Sub

#End Region

End Class
End Namespace
