' Adds an ArcMap command that, on click, rebuilds a named command bar's drawing-tool slot around
' the polygon tool. It removes any of six known items, inserts the polygon tool at an anchor
' item's index, starts a new group there and makes it the current tool. OnCreate must run first to
' put the host application into MapSession.MxApplication, the shared property OnClick reads and
' the other commands here also write. COM registration lists the class in the MxCommands category.
' Errors are reported in a message box with the stage number reached.
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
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
    ''' ClassId, InterfaceId and EventsId fix this command's COM identity. New values would register
    ''' a different class, and existing toolbar entries would no longer match it.
    ''' </summary>
    <ProgId("RenveTia10.s_polygon")> _
        <ComClass(s_polygon.ClassId, s_polygon.InterfaceId, s_polygon.EventsId)> _
    Public NotInheritable Class s_polygon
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
        ''' The registry key comes from formatting the type GUID with FolderGUID. Unregistration
        ''' formats it identically, so both routines must change together.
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

        Public Const ClassId As String = "027adea1-8132-48e0-970f-fab9cfe27d60"
        Public Const InterfaceId As String = "a5477a05-65dd-4011-a5e3-20104f919408"
        Public Const EventsId As String = "8fc2a6f6-a887-479d-813a-41bb0061924e"

        ''' <summary>
        ''' Caption, name and bitmap are this command's own; the category, message and tooltip
        ''' strings are the same as in the other commands.
        ''' </summary>
        Public Sub New()
            MyBase.m_category = ResourceStrings.CommandCategory
            MyBase.m_caption = ResourceStrings.s_polygonCaption
            MyBase.m_message = ResourceStrings.Message
            MyBase.m_toolTip = ResourceStrings.Message
            MyBase.m_name = ResourceStrings.s_polygonName
            MyBase.m_checked = False
            MyBase.m_bitmap = ImageResources.draw_polygon1
        End Sub

        ''' <summary>
        ''' Any hook other than an IMxApplication leaves the stored application alone and disables
        ''' the command. Nothing changes when the hook is Nothing.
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
        ''' The polygon tool is removed along with the other five items before being inserted again,
        ''' so repeated clicks leave a single copy.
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

            Try
                ' Stage 1 covers fetching the application, document and bar and checking the
                ' anchor. Stage 2 covers the deletions and the insertion.
                errIndex = 1
                mxApp = MapSession.MxApplication
                ' When OnCreate stored no application, mxApp is Nothing and this access throws, so
                ' the message shows stage 1.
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

                Dim pCommandItemUID As ICommandItem
                Dim pCommandBarUID As ICommandBar

                ' The anchor gives the insertion point, so without it the click exits before
                ' deleting anything.
                If pbar.Find(commandbarUID, False) Is Nothing Then Exit Sub

                errIndex = 2
                ' Find returns Nothing for an absent item and the Delete is skipped, so any mix of
                ' present items is handled.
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
                ' The anchor's index is read only after the deletions, since removed items ahead
                ' of it lower it. For example, index 6 with three removed items before it reads as
                ' 3.
                pCommandItem = pbar.Find(commandbarUID, False)
                ' The anchor item was confirmed present before the deletions, so its index can be
                ' read here.
                lindex = pCommandItem.Index
                ' The polygon tool is added at the anchor's index and then located by UID. If it
                ' is missing, the click ends before grouping or activation.
                pbar.Add(PolygonToolUID, CLng(lindex))
                pCommandItem = pbar.Find(PolygonToolUID, False)
                If pCommandItem Is Nothing Then Exit Sub
                ' Group = True makes the polygon tool start a new group on the bar.
                pCommandItem.Group = True
                ' Setting CurrentTool activates the polygon tool right away.
                mxApp.CurrentTool = pCommandItem
                CType(pbar, ICommandItem).Refresh()
            Catch ex As Exception
                ' Shows the error text, then ErrMsg, then the stage, so a failed Add ends with 2.
                MsgBox(Err.Description & ResourceStrings.ErrMsg & errIndex)
            End Try
        End Sub
End Class

End Namespace
