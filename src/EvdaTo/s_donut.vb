' Adds an ArcMap command that, when clicked, swaps the drawing tool shown on a named command bar.
' It deletes any of six known tool and command items, inserts the circle tool at the position of
' an anchor item, starts a new group there and makes it the current tool. OnCreate must run before
' OnClick, because it stores the host application in the shared MapSession.MxApplication that
' OnClick reads. The other command classes here write that same property. OnClick failures appear
' in a message box tagged with the stage number reached.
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
    ''' The fixed ClassId, InterfaceId and EventsId identify this command to COM. Changing them
    ''' registers it as a different class, so toolbars that held the old one lose it.
    ''' </summary>
    <ProgId("RenveTia10.s_donut")> _
    <ComClass(s_donut.ClassId, s_donut.InterfaceId, s_donut.EventsId)> _
    Public NotInheritable Class s_donut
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
        ''' Formats the type's GUID through the FolderGUID resource pattern. The unregister routine
        ''' below builds the key the same way, so the two must stay in step.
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

        Public Const ClassId As String = "9b1171da-628c-495e-a034-789c9947157f"
        Public Const InterfaceId As String = "9d908076-174a-4625-aa72-c75c3b420555"
        Public Const EventsId As String = "440ad6f1-ec30-47de-b8d0-267952282603"

        ''' <summary>
        ''' Caption, name and bitmap are specific to this class; category, message and tooltip come
        ''' from resources shared with the other commands.
        ''' </summary>
        Public Sub New()
            MyBase.m_category = ResourceStrings.CommandCategory
            MyBase.m_caption = ResourceStrings.s_donutCaption
            MyBase.m_message = ResourceStrings.Message
            MyBase.m_toolTip = ResourceStrings.Message
            MyBase.m_name = ResourceStrings.s_donutName
            MyBase.m_checked = False
            MyBase.m_bitmap = ImageResources.circle_donut1
        End Sub

        ''' <summary>
        ''' A hook that is not an IMxApplication leaves MapSession.MxApplication unchanged and
        ''' disables the command. A Nothing hook changes neither value.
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
        ''' Deleting first and then adding means repeated clicks give the same bar, because the
        ''' circle tool is itself among the six items removed before it is inserted again.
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
                ' errIndex records the stage for the error message. Stage 1 covers reading the
                ' application, document and bar and checking the anchor; stage 2 covers the
                ' deletions and the insertion.
                errIndex = 1
                mxApp = MapSession.MxApplication
                ' If OnCreate never stored an application, mxApp is Nothing and this line throws,
                ' which is reported as stage 1.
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

                ' Without the anchor there is no position to insert at, so the bar is left
                ' untouched instead of losing its tools.
                If pbar.Find(commandbarUID, False) Is Nothing Then Exit Sub

                errIndex = 2
                ' Delete runs only when Find returns an item, so a bar holding any subset of the
                ' six items is handled without error.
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
                ' The anchor is looked up after the deletions because removing items ahead of it
                ' lowers its index. For example, an anchor at 5 with two deleted items before it
                ' reads as 3.
                pCommandItem = pbar.Find(commandbarUID, False)
                ' The anchor item was confirmed present before the deletions, so its index can be
                ' read here.
                lindex = pCommandItem.Index
                ' The circle tool goes in at the anchor's current index and is then fetched again
                ' by its UID. If it cannot be found, the click ends before grouping or activation.
                pbar.Add(CircleToolUID, CLng(lindex))
                pCommandItem = pbar.Find(CircleToolUID, False)
                If pCommandItem Is Nothing Then Exit Sub
                ' Group = True starts a new group at this item, so the bar separates it from the
                ' items before it.
                pCommandItem.Group = True
                ' Making it the current tool lets the user draw at once, without first picking it
                ' on the bar.
                mxApp.CurrentTool = pCommandItem
                CType(pbar, ICommandItem).Refresh()
            Catch ex As Exception
                ' Joins the error text, the ErrMsg resource and the stage, so an exception thrown
                ' by a Delete ends the message with 2.
                Dim rs As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.ErrMsg & errIndex)
            End Try
        End Sub

    End Class
End Namespace
