' Adds an ArcMap command whose click puts the polyline tool into a named command bar's
' drawing-tool slot. It deletes any of six known items, inserts the polyline tool at an anchor
' item's current index, flags it as a new group and makes it the active tool. OnClick needs
' OnCreate to have stored the host application in MapSession.MxApplication, a shared property the
' other command classes here also assign. Registration adds the class to the MxCommands category.
' Any error in OnClick is shown with the stage number reached.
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
    ''' The three constant GUIDs give this command its COM identity. Altering them makes ArcMap see
    ''' a different class, and toolbars that referenced the old one lose it.
    ''' </summary>
    <ProgId("RenveTia10.s_polyline")> _
    <ComClass(s_polyline.ClassId, s_polyline.InterfaceId, s_polyline.EventsId)> _
    Public NotInheritable Class s_polyline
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
        ''' Formats the type GUID with FolderGUID to form the category key. UnregisterFunction
        ''' relies on the same format to remove that entry.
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

        Public Const ClassId As String = "43e7e35d-176a-4ee1-be45-96e53c2767df"
        Public Const InterfaceId As String = "f9adf01a-60a9-4b03-b56c-ed2cdef2fa37"
        Public Const EventsId As String = "4bbc1b88-6a84-4796-b9c0-c9df6ad1e6f1"

        ''' <summary>
        ''' Caption, name and bitmap set this command apart; the category, message and tooltip
        ''' resources are shared with the other commands.
        ''' </summary>
        Public Sub New()
            MyBase.m_category = ResourceStrings.CommandCategory
            MyBase.m_caption = ResourceStrings.s_polylineCaption
            MyBase.m_message = ResourceStrings.Message
            MyBase.m_toolTip = ResourceStrings.Message
            MyBase.m_name = ResourceStrings.s_polylineName
            MyBase.m_checked = False
            MyBase.m_bitmap = ImageResources.drawPl2
        End Sub

        ''' <summary>
        ''' Only an IMxApplication hook is stored, and it also decides m_enabled. A Nothing hook
        ''' leaves both untouched.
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
        ''' Since the polyline tool is deleted along with the other five items before being
        ''' re-added, clicking repeatedly never stacks copies on the bar.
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
                ' errIndex is 1 while the application, document, bar and anchor are checked, and 2
                ' from the deletions onward.
                errIndex = 1
                mxApp = MapSession.MxApplication
                ' If OnCreate never stored an application, mxApp is Nothing, this line throws and
                ' the message reports stage 1.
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

                ' With no anchor there is nowhere to insert, so the click exits before anything is
                ' deleted.
                If pbar.Find(commandbarUID, False) Is Nothing Then Exit Sub

                errIndex = 2
                ' Each Delete is guarded by a Nothing check on Find's result, so absent items are
                ' skipped without error.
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
                ' The anchor is located after the deletions because removing items in front of it
                ' reduces its index. For example, an anchor at 5 with two removed items before it
                ' reads as 3.
                pCommandItem = pbar.Find(commandbarUID, False)
                ' The anchor item was confirmed present before the deletions, so its index can be
                ' read here.
                lindex = pCommandItem.Index
                ' The item returned by Add is overwritten by a fresh Find on the polyline tool's
                ' UID. If that finds nothing, the click ends before grouping or activation.
                pCommandItem = pbar.Add(PolylineToolUID, CLng(lindex))
                pCommandItem = pbar.Find(PolylineToolUID, False)
                If pCommandItem Is Nothing Then Exit Sub
                ' Group = True starts a new group at the polyline tool, visually separating it
                ' from the items before it.
                pCommandItem.Group = True
                ' Making it the current tool means the user can start drawing without selecting it
                ' on the bar.
                mxApp.CurrentTool = pCommandItem
                CType(pbar, ICommandItem).Refresh()
            Catch ex As Exception
                ' The stage number closes the message, so a failure during deletion or insertion
                ' shows 2 after the ErrMsg text.
                MsgBox(Err.Description & ResourceStrings.ErrMsg & errIndex)
            End Try
        End Sub

    End Class
End Namespace
