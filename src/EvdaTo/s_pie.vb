' Adds an ArcMap command whose click replaces the drawing tool on a named command bar with the pie
' tool. It removes any of six known items, inserts the pie tool at an anchor item's position,
' marks it as a new group and activates it. OnClick depends on OnCreate having stored the host
' application in the shared MapSession.MxApplication, which the other command classes here also
' set. Registration adds the class to the MxCommands category so ArcMap can list it. Errors are
' shown in a message box that names the stage reached.
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports Support

Namespace EvdaTo
    ''' <summary>
    ''' These three constant GUIDs are this command's COM identity. Editing them makes ArcMap treat
    ''' it as a new class, and toolbars holding the old one lose it.
    ''' </summary>
    <ComClass(s_pie.ClassId, s_pie.InterfaceId, s_pie.EventsId), _
     ProgId("RenveTia10.s_pie")> _
    Public NotInheritable Class s_pie
        Inherits BaseCommand

#Region "COM Registration Function(s)"
        ' These routines will get called at time of registration/unregistration of this assembly
        ' to register the appropriate component category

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

        ''' <summary>
        ''' Builds the category key by formatting the type GUID with the FolderGUID pattern. The
        ''' unregister routine must use the same pattern, or removal misses the entry.
        ''' </summary>
        Private Shared Sub ArcGISCategoryRegistration(ByVal o As Type)
            Dim strGUID As String = String.Format(ResourceStrings.FolderGUID, o.GUID)
            ' Register the class with the MxCommands category
            CATIDs.MxCommands.Register(strGUID)
        End Sub

        Private Shared Sub ArcGISCategoryUnregistration(ByVal o As Type)
            Dim strGUID As String = String.Format(ResourceStrings.FolderGUID, o.GUID)
            ' Unregister the class from the MxCommands category
            CATIDs.MxCommands.Unregister(strGUID)
        End Sub

#End Region

        Public Const ClassId As String = "5bcc3fc1-6ed6-40dc-a5b0-9c982ecfcab6"
        Public Const InterfaceId As String = "6734a199-4a89-4ecc-8c7f-25b5386b0890"
        Public Const EventsId As String = "252decf2-deb8-429d-8bd1-95206c25e30c"

        ''' <summary>
        ''' Only the caption, name and bitmap differ from the other commands; category, message and
        ''' tooltip resources are shared.
        ''' </summary>
        Public Sub New()
            MyBase.m_category = ResourceStrings.CommandCategory
            MyBase.m_caption = ResourceStrings.s_pieCaption
            MyBase.m_message = ResourceStrings.Message
            MyBase.m_toolTip = ResourceStrings.Message
            MyBase.m_name = ResourceStrings.s_pieName
            MyBase.m_checked = False
            MyBase.m_bitmap = ImageResources.circ_segment
        End Sub

        ''' <summary>
        ''' The application is stored only for an IMxApplication hook, and the command is disabled
        ''' otherwise. A Nothing hook leaves both values as they were.
        ''' </summary>
        Public Overrides Sub OnCreate(ByVal hook As Object)
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = hook
                End If

                ' Disable if it is not ArcMap
                m_enabled = TypeOf hook Is IMxApplication
            End If
        End Sub

        ''' <summary>
        ''' Because the pie tool is among the items deleted before insertion, clicking again yields
        ''' the same bar rather than a second copy.
        ''' </summary>
        Public Overrides Sub OnClick()
            Dim mxApp As IApplication
            Dim pdoc As IDocument
            Dim pbar As ICommandBar
            Dim docName As UID = New UIDClass
            Dim lindex As Long
            Dim errIndex As Long
            Dim pCommandItem As ICommandItem

            Dim commandbarUID As UID
            Dim CommandsUID2 As UID
            Dim CommandsUID As UID
            Dim PolygonToolUID As UID
            Dim PolylineToolUID As UID
            Dim CircleToolUID As UID
            Dim PieToolUID As UID
            Dim pCommandItemUID As ICommandItem
            Dim pCommandBarUID As ICommandBar

            Try
                ' Stage 1 spans getting the application, document and bar and checking the anchor.
                ' Stage 2, set below, spans the deletions and the insertion.
                errIndex = 1
                mxApp = MapSession.MxApplication
                ' mxApp is Nothing when OnCreate stored no application, so this throws and the
                ' error is reported as stage 1.
                pdoc = mxApp.Document
                pbar = pdoc.CommandBars.Find(ResourceStrings.CommandBarName, False, False)
                If pbar Is Nothing Then
                    Exit Sub
                End If

                commandbarUID = New UIDClass
                commandbarUID.Value = ResourceStrings.ComandBarES
                PolylineToolUID = New UIDClass
                PolylineToolUID.Value = ResourceStrings.Polyline_Tool
                PolygonToolUID = New UIDClass
                PolygonToolUID.Value = ResourceStrings.Polygon_Tool
                CommandsUID = New UIDClass
                CommandsUID.Value = ResourceStrings.Commands
                CommandsUID2 = New UIDClass
                CommandsUID2.Value = ResourceStrings.Commands1
                CircleToolUID = New UIDClass
                CircleToolUID.Value = ResourceStrings.Circle_Tool
                PieToolUID = New UIDClass
                PieToolUID.Value = ResourceStrings.Pie_Tool

                ' A missing anchor exits before anything is deleted, so the bar is not left
                ' without tools.
                If pbar.Find(commandbarUID, False) Is Nothing Then Exit Sub

                errIndex = 2
                ' Each item is deleted only if Find returns it, so bars holding some, none or all
                ' of the six are handled.
                pCommandItemUID = pbar.Find(PolylineToolUID, False)
                If Not pCommandItemUID Is Nothing Then
                    pCommandItemUID.Delete()
                End If

                pCommandItemUID = pbar.Find(PolygonToolUID, False)
                If Not pCommandItemUID Is Nothing Then
                    pCommandItemUID.Delete()
                End If

                pCommandItemUID = pbar.Find(CommandsUID, False)
                If Not pCommandItemUID Is Nothing Then
                    pCommandItemUID.Delete()
                End If

                pCommandItemUID = pbar.Find(CommandsUID2, False)
                If Not pCommandItemUID Is Nothing Then
                    pCommandItemUID.Delete()
                End If

                pCommandItemUID = pbar.Find(CircleToolUID, False)
                If Not pCommandItemUID Is Nothing Then
                    pCommandItemUID.Delete()
                End If

                pCommandItemUID = pbar.Find(PieToolUID, False)
                If Not pCommandItemUID Is Nothing Then
                    pCommandItemUID.Delete()
                End If

                CType(pbar, ICommandItem).Refresh()
                pCommandBarUID = TryCast(pbar.Find(commandbarUID, False), ICommandBar)
                ' The anchor's index is read after the deletions because items removed ahead of it
                ' shift it down. For example, index 4 with one removed item before it becomes 3.
                pCommandItem = pbar.Find(commandbarUID, False)
                ' The anchor item was confirmed present before the deletions, so its index can be
                ' read here.
                lindex = pCommandItem.Index
                ' The value returned by Add is replaced on the next line by a fresh lookup of the
                ' pie tool's UID. A failed lookup ends the click before grouping or activation.
                pCommandItem = pbar.Add(PieToolUID, CLng(lindex))
                pCommandItem = pbar.Find(PieToolUID, False)
                If pCommandItem Is Nothing Then Exit Sub
                ' Group = True begins a new group at the pie tool, setting it apart from the
                ' preceding items.
                pCommandItem.Group = True
                ' Activating the tool immediately spares the user a second click on the bar.
                mxApp.CurrentTool = pCommandItem
                CType(pbar, ICommandItem).Refresh()
            Catch ex As Exception
                ' The message ends with the stage number, so a failure while deleting or inserting
                ' shows 2 after the ErrMsg text.
                Dim rs As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.ErrMsg & errIndex)
            End Try
        End Sub

    End Class
End Namespace
