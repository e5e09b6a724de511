Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports Microsoft.Win32
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports Support

Namespace EvdaTo
''' <summary>
''' Toolbar command that clears the related smoothing and vertex commands from the custom toolbar,
''' inserts the pTarget1 command beside the large-vertices tool and makes it the current tool. The
''' Guid here must equal ClassId below.
''' </summary>
<ProgId("RenveTia10.splitAllVertices")> _
<ComClass(splitAllVertices.ClassId, splitAllVertices.InterfaceId, splitAllVertices.EventsId)> _
Public NotInheritable Class splitAllVertices
    Inherits BaseCommand


#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM; ComVisible(False) keeps it off the class's COM
    ''' interface.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal, so a GUID ee044ded-75ff-4729-b873-92fa2ece9606 gives
        ' HKEY_CLASSES_ROOT\CLSID\{ee044ded-75ff-4729-b873-92fa2ece9606}.
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(sKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(sKey)
    End Sub
#End Region

    ''' <summary>
    ''' Each class needs its own three values, and ClassId must match the Guid attribute on the
    ''' class.
    ''' </summary>
    Public Const ClassId As String = "ee044ded-75ff-4729-b873-92fa2ece9606"
    Public Const InterfaceId As String = "43ff640e-c7ac-4839-b15a-775365352235"
    Public Const EventsId As String = "947b2a36-14c6-466a-8a38-6be0fb7fd1d0"

    Public Sub New()
        MyBase.New()
        m_category = "EvdaTo" 'localizable string
        m_caption = "Add a new vertex between each pair of successive vertices"
        m_message = "Click in the cntr of the vertex, drag to desired rotation angle and release. For size, hole diameter = 10x hole diameter and slot length = 20x slot width."
        m_toolTip = m_message
        m_name = "RenveTia_SegmentAllVertices_Tool"
        m_checked = False
        m_bitmap = ImageResources.split_all_vertices
    End Sub

    Public Overloads Overrides Sub OnCreate(ByVal hook As Object)
        ' A Nothing hook returns before MapSession.MxApplication is set, so that shared value
        ' keeps whatever an earlier command stored.
        If hook Is Nothing Then Exit Sub
        ' OnClick reads the application from this shared property rather than from the hook, so
        ' clicking depends on this assignment.
        If TypeOf hook Is IMxApplication Then
            MapSession.MxApplication = DirectCast(hook, IMxApplication)
            m_enabled = True
        Else
            m_enabled = False
        End If

    End Sub

    Public Overloads Overrides Sub OnClick()
        Dim intPos2 As Long
        Dim pUID As New UID

        Try
            Dim mxDoc As IDocument
            Dim pCmdItemET As ICommandItem
            Dim pCmdBarET As ICommandBar
            Dim pCmdBarPosET As Long
            Dim pCmdItemET2 As ICommandItem
            Dim pApp As IApplication
            Dim pTarget As UID
            Dim pAdd As UID
            Dim pRemove As UID
            Dim pTarget1 As UID
            Dim pTarget2 As UID
            Dim pTarget3 As UID
            Dim pCmdItem As ICommandItem

            intPos2 = 1
            pApp = MapSession.MxApplication
            mxDoc = pApp.Document

            'find the popupmenu and set the menu name to a variable.
            Dim pPopupMenu As ICommandBar = mxDoc.CommandBars.Find("RenveTia_tools_toolbar")
            ' Without the custom toolbar the click changes nothing.
            If pPopupMenu Is Nothing Then Exit Sub

            'add the add vertices tool to the popup
            pTarget = New UID
            pTarget.Value = "RenveTia_SegmentLargeVertices_Tool"

            pAdd = New UID
            ' pAdd and pRemove hold the same identifier, so the two lookups below can remove up to
            ' two copies of that command.
            pAdd.Value = "RenveTia_tools_toolbar_Main_largeTool7_Command"

            pRemove = New UID
            pRemove.Value = "RenveTia_tools_toolbar_Main_largeTool7_Command"
            pTarget1 = New UID
            pTarget1.Value = "RenveTia_tools_toolbar_Main_localSpline7_Command"
            pTarget2 = New UID
            pTarget2.Value = "RenveTia_tools_toolbar_All_SplineOneSmooth7_Command"
            pTarget3 = New UID
            ' The SmoothT command is not in this removal list, so an item with that identifier
            ' stays on the toolbar.
            pTarget3.Value = "RenveTia_tools_toolbar_All_SplineOneSmoothB_Command"

            ' Without the large-vertices tool there is no position to insert at, so nothing is removed.
            If pPopupMenu.Find(pTarget, False) Is Nothing Then Exit Sub

            'just to be sure, remove the tool from the custom toolbar separately
            pCmdItem = pPopupMenu.Find(pAdd)
            ' Find returns a single item, so each check removes at most one copy, and a command
            ' that is absent is skipped.
            If Not pCmdItem Is Nothing Then
                pCmdItem.Delete()
            End If
            pCmdItem = pPopupMenu.Find(pRemove)
            If Not pCmdItem Is Nothing Then
                pCmdItem.Delete()
            End If
            pCmdItem = pPopupMenu.Find(pTarget1)
            If Not pCmdItem Is Nothing Then
                pCmdItem.Delete()
            End If
            pCmdItem = pPopupMenu.Find(pTarget2)
            If Not pCmdItem Is Nothing Then
                pCmdItem.Delete()
            End If
            pCmdItem = pPopupMenu.Find(pTarget3)
            If Not pCmdItem Is Nothing Then
                pCmdItem.Delete()
            End If

            ' Redraws the toolbar once all removals are done and before the anchor position is
            ' read.
            CType(pPopupMenu, ICommandItem).Refresh()

            'get the CommandBar interface for the popup menu
            pCmdBarET = TryCast(pPopupMenu.Find((pTarget), False), ICommandBar)
            pCmdItemET2 = pPopupMenu.Find((pTarget), False)
            ' The large-vertices tool was confirmed present before the removals, so its index can be
            ' read here.
            pCmdBarPosET = pCmdItemET2.Index

            'add the command at the position of the large vertices tool
            Dim pNewItem As ICommandItem = pPopupMenu.Add(pTarget1, (pCmdBarPosET))

            'find the added command on the toolbar
            pCmdItemET = pPopupMenu.Find(pTarget1, False)

            ' pTarget1 was removed above and then inserted at the anchor's index, so repeated
            ' clicks keep one copy; if it cannot be found, exit before the grouping or the current
            ' tool is changed.
            If pCmdItemET Is Nothing Then
                Exit Sub
            End If

            'Set the group property of the added button to true
            pCmdItemET.Group = True

            'Set the added tool as current tool
            pApp.CurrentTool = pCmdItemET

            ' The final redraw shows the new item; Group = True starts a new group, so a separator
            ' is drawn before it.
            CType(pPopupMenu, ICommandItem).Refresh()

        Catch ex As Exception
            ' Any failure in the steps above ends here as a message box; removals already made
            ' stay in place.
            Dim i As MsgBoxResult = MsgBox(Err.Description & " in Routine OnClick at line " & intPos2)
        End Try

    End Sub

End Class
End Namespace
