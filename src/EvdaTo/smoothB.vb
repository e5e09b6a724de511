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
''' puts this command back beside the large-vertices tool and makes it the current tool. The Guid
''' here must equal ClassId below.
''' </summary>
<ProgId("RenveTia10.smoothB")> _
<ComClass(smoothB.ClassId, smoothB.InterfaceId, smoothB.EventsId)> _
Public NotInheritable Class smoothB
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
        ' The doubled braces are literal, so a GUID a2327204-9899-418e-8656-1c5c5505eea4 gives
        ' HKEY_CLASSES_ROOT\CLSID\{a2327204-9899-418e-8656-1c5c5505eea4}.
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
    Public Const ClassId As String = "a2327204-9899-418e-8656-1c5c5505eea4"
    Public Const InterfaceId As String = "db7de897-f49e-40e0-826f-3fdb75783031"
    Public Const EventsId As String = "304e930e-3e41-41ab-b096-dd27defb6beb"

    Public Sub New()
        MyBase.New()
        m_category = "EvdaTo" 'localizable string
        m_caption = "Spline all selected lines once with current PB7 settings"
        m_message = "This tool checks the selected lines for duplicate vertices and removes them before executing the smoothing algorithm."
        m_toolTip = m_message
        ' pTarget3 in OnClick holds this same string, so the two must stay equal for this command
        ' to be found, removed and reinserted.
        m_name = "RenveTia_tools_toolbar_All_SplineOneSmoothB_Command"
        m_checked = False
        m_bitmap = ImageResources.bSpline7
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
            Dim pTarget4 As UID
            Dim pCmdItem As ICommandItem


            intPos2 = 1
            pApp = MapSession.MxApplication
            mxDoc = pApp.Document

            'find the popupmenu and set the menu name to a variable.
            Dim pPopupMenu As ICommandBar = mxDoc.CommandBars.Find("RenveTia_tools_toolbar")
            ' Without the custom toolbar the click changes nothing.
            If pPopupMenu Is Nothing Then Exit Sub

            'add the tool next to the large vertices tool to prevent a Smooth menu index change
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
            ' The command inserted below is also in the removal list, so repeated clicks leave one
            ' copy instead of adding another each time.
            pTarget3.Value = "RenveTia_tools_toolbar_All_SplineOneSmoothB_Command"
            pTarget4 = New UID
            pTarget4.Value = "RenveTia_tools_toolbar_All_SplineOneSmoothT_Command"


            ' Without the large-vertices tool there is no position to insert at, so nothing is removed.
            If pPopupMenu.Find(pTarget, False) Is Nothing Then Exit Sub

            intPos2 = 2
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
            pCmdItem = pPopupMenu.Find(pTarget4)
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
            Dim pNewItem As ICommandItem = pPopupMenu.Add(pTarget3, (pCmdBarPosET))
            ' The Add just above inserts at the anchor's index so the command sits beside the
            ' large-vertices tool; it is then looked up again by identifier.
            pCmdItemET = pPopupMenu.Find(pTarget3, False)

            ' If the inserted command cannot be found, exit before the grouping or the current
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
