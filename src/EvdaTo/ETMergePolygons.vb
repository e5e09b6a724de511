' Implements an ArcMap editor tool that merges polygons along a line the user drags across the
' map. Editor start and stop events set the enabled flag from a license check, and OnClick stores
' the focus map's display objects, so OnClick must run before the drag handlers, which convert
' pixels through the stored display transformation. A drag runs OnMouseDown, OnMouseMove and
' OnMouseUp in that order, sharing the line feedback, the last mouse position and the two
' endpoints through fields. OnMouseUp projects the endpoints into the edited layer's coordinates,
' checks the line against that layer, then wraps the merge call in an edit operation that is
' committed or aborted. Key releases reuse the last mouse position to compute an area or to change
' a stored setting.
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports System.IO
Imports Support

Namespace EvdaTo

<ComClass(ETMergePolygons.ClassId, ETMergePolygons.InterfaceId, ETMergePolygons.EventsId)> _
<ProgId("RenveTia10.ETMergePolygons")> _
Public NotInheritable Class ETMergePolygons
    Inherits BaseTool

#Region "COM GUIDs"
    Public Const ClassId As String = "877cd1f3-7161-46ff-9a2c-c77ac5622939"
    Public Const InterfaceId As String = "13e4ab93-f40d-4aaf-ae12-196cf306e77b"
    Public Const EventsId As String = "5deb0d00-492d-4f21-aa59-41b7d7087690"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Weak references let each constructed tool be recorded without the shared list keeping it
    ''' alive.
    ''' </summary>
    Private Shared m_listeners As New List(Of System.WeakReference)

    ' Needed for ArcGIS 10 or higher
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Runs at COM registration and adds the class to the ArcMap commands category so it can be
        ' placed on toolbars.
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)

        ' The key name is built by inserting the class GUID into a format string from resources,
        ' and unregistration builds the same key, so both calls refer to one entry.
        Dim sKeyName As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(sKeyName)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)

        Dim sKeyName As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(sKeyName)

    End Sub

#End Region
#Region "Member Variables"
    Private m_pEditor As IEditor
    Private m_bEnabled As Boolean
    ''' <summary>
    ''' Set in OnClick; the mouse and key handlers turn screen pixels into map points through
    ''' m_pDisplayTransformation, so they depend on OnClick having run.
    ''' </summary>
    Private m_pActiveView As IActiveView
    Private m_pDisplayTransformation As IDisplayTransformation
    ''' <summary>
    ''' A new feedback object is created on each mouse press and stopped on release; it draws the
    ''' rubber-band line while the button is held.
    ''' </summary>
    Private m_pNewLineFeedback As INewLineFeedback
    Private m_ScrDisp As IScreenDisplay
    Private m_refreshState As String
    ''' <summary>
    ''' True only between OnMouseDown and OnMouseUp; it gates feedback movement in OnMouseMove.
    ''' </summary>
    Private m_bMouseDown As Boolean
    ''' <summary>
    ''' Last pointer position in pixels, kept because key events carry no coordinates.
    ''' </summary>
    Private m_iXMouse As Integer
    Private m_iYMouse As Integer
    ''' <summary>
    ''' Drag endpoints in map coordinates; OnMouseUp projects them in place into the edited layer's
    ''' spatial reference before using them.
    ''' </summary>
    Private m_pOrigin As IPoint
    Private m_pDestination As IPoint

#End Region

    ''' <summary>
    ''' Declared as the concrete Editor and Map classes so WithEvents can bind the handlers below;
    ''' assigning these fields is what connects the handlers.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor
    Private WithEvents m_pActiveViewEvents As Map

#Region "Class Constructor"
    Public Sub New()
        ' Observer interface (add instance to the list)
        SyncLock m_listeners
            m_listeners.Add(New WeakReference(Me))
        End SyncLock

        MyBase.m_category = ResourceStrings.GetString(71)
        MyBase.m_caption = ResourceStrings.GetString(43945)
        MyBase.m_message = ResourceStrings.GetString(43974)
        MyBase.m_toolTip = ResourceStrings.GetString(43974)
        MyBase.m_name = ResourceStrings.GetString(44226)
        MyBase.m_helpID = 1038
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.merge_polygons1
        ' The cursor is built from embedded image bytes; if that fails the error is shown, but
        ' construction still completes.
        Try
            Dim ms = New MemoryStream(ImageResources.sel_new1)
            m_cursor = New System.Windows.Forms.Cursor(ms)
        Catch ex As Exception
            Dim Msg = MsgBox(Err.Description & ResourceStrings.GetString(5210), MsgBoxStyle.OkOnly)
        End Try
    End Sub
#End Region

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try 'ArcMap
            ' With no hook nothing is initialised and the enabled flag keeps its default.
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    'Initialize
                    MapSession.MxApplication = CType(hook, IMxApplication)
                    m_pEditor = EditorAccess.GetEditor()
                    ' Assigning the editor to the WithEvents field subscribes the start and stop
                    ' editing handlers.
                    m_pEditorEvents = CType(m_pEditor, Editor)
                    ' The enabled state follows m_bEnabled, which starts False, so the tool stays
                    ' disabled until a start- or stop-editing handler sets it.
                    MyBase.m_enabled = m_bEnabled
                Else
                    MyBase.m_enabled = False
                End If
            End If
        Catch ex As Exception
            Dim Msg = MsgBox(Err.Description, vbOKOnly, ResourceStrings.GetString(71))
        End Try
    End Sub

    ''' <summary>
    ''' Returns the event-driven flag rather than the value stored at creation, so enabling follows
    ''' editing sessions whenever the framework asks.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bEnabled
        End Get
    End Property
    ''' <summary>
    ''' The license check is repeated when editing starts; any error disables the tool and reports
    ''' the error number, description and source.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Try
            'enabled
            m_bEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(2053), False, False)
        Catch ex As Exception
            m_bEnabled = False

            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & _
                   Err.Source & ResourceStrings.GetString(4546), MsgBoxStyle.OkOnly)
        End Try
    End Sub
    ''' <summary>
    ''' The same check runs when editing stops; on an error the message is shown and m_bEnabled
    ''' keeps its previous value.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        Try
            'enabled
            m_bEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(2053), False, False)
        Catch ex As Exception

            Dim Msg = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & _
                             Err.Source & ResourceStrings.GetString(4629), MsgBoxStyle.OkOnly)
        End Try
    End Sub

    ''' <summary>
    ''' One-shot refresh: after a draw, if the state marker equals one resource value, the view is
    ''' refreshed once and the marker is moved to another value so the redraw this causes doesn't
    ''' refresh again.
    ''' </summary>
    Private Sub m_pActiveView_AfterDraw(ByVal display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            If m_refreshState = ResourceStrings.GetString(94) Then
                m_pActiveView.Refresh()
                m_refreshState = ResourceStrings.GetString(101)
            End If
        Catch ex As Exception
            Dim Msg = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & _
                             Err.Source & ResourceStrings.GetString(4698), MsgBoxStyle.OkOnly)
        End Try
    End Sub


#Region "BaseTool Overrides Codes"

    Public Overrides Sub OnClick()

        Dim pApp As IApplication = CType(MapSession.MxApplication, IApplication)
        Dim pD As IMxDocument = CType(pApp.Document, IMxDocument)

        'get the active view
        m_pActiveView = pD.FocusMap
        m_pDisplayTransformation = m_pActiveView.ScreenDisplay.DisplayTransformation

        ' Hooking the focus map's events here means AfterDraw follows whichever map had focus at
        ' the last click.
        m_pActiveViewEvents = CType(pD.FocusMap, Map)
        m_ScrDisp = m_pActiveView.ScreenDisplay

    End Sub

    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        Return True 'enable right click context menu
    End Function

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim area As Double
        Dim pAdvancedDisplay As New ChoiceWithOptionsDialog()

        Try
            ' The pixel position saved by the last mouse move becomes a map point, and its
            ' envelope is expanded as a ratio of 1.1 about its centre.
            Dim pMouse As IPoint = m_pDisplayTransformation.ToMapPoint(m_iXMouse, _
                                                                       m_iYMouse)
            Dim curr_env As IEnvelope = pMouse.Envelope

            curr_env.Expand(1.1, 1.1, True)

            Dim resp, curr_act As String

            ' Shift is not examined, so the letter matches in either case.
            If keyCode = Keys.S Then ' "S" capital key
                area = MapHelpers.ETArea(curr_env)
                Exit Sub
            End If

            ' The dialog is seeded with the current extend action and the cursor envelope; a
            ' non-empty answer is stored and saved at once, an empty one leaves the setting
            ' unchanged, and any other key does nothing.
            If keyCode = Keys.A Then   ' "A" capital key
                curr_act = SettingsAccessor.Settings.Extend_Action
                resp = pAdvancedDisplay.getModalResult(ResourceStrings.GetString(41164), ResourceStrings.GetString(1178), curr_act, curr_env, ResourceStrings.GetString(41195))
                If Len(resp) > 0 Then
                    SettingsAccessor.Settings.Extend_Action = resp
                    SettingsAccessor.Settings.Save()
                End If

                Exit Sub
            End If


        Catch ex As Exception
            Dim Msg = MsgBox(Err.Description & ResourceStrings.GetString(106), MsgBoxStyle.OkOnly)
        End Try
    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        'Mouse move
        Try
            ' Stored on every move, even with no button down, so OnKeyUp always has the latest
            ' position.
            m_iXMouse = X
            m_iYMouse = Y

            ' The feedback object exists only after a press, so this flag also keeps the handler
            ' from moving a feedback that was never started.
            If m_bMouseDown Then
                m_pNewLineFeedback.MoveTo(m_pDisplayTransformation.ToMapPoint(X, Y))
            End If

            Exit Sub
        Catch ex As Exception
            Dim Msg = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & _
                             Err.Source & ResourceStrings.GetString(443), MsgBoxStyle.OkOnly)
        End Try

    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            m_bMouseDown = True

            m_pNewLineFeedback = New NewLineFeedback
            m_pNewLineFeedback.Display = m_pEditor.Display
            ' Each press starts a new rubber-band line at the press point on the editor's display.
            m_pNewLineFeedback.Start(m_pDisplayTransformation.ToMapPoint(X, Y))
            ' The origin is converted as a separate point, so the later in-place projection
            ' changes only this point and not the feedback's start.
            m_pOrigin = m_pDisplayTransformation.ToMapPoint(X, Y)
        Catch ex As Exception
            Dim Msg = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & _
                             Err.Source & ResourceStrings.GetString(4765), MsgBoxStyle.OkOnly)
        Finally

        End Try
    End Sub


    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim bcheck As Boolean
        Dim lret As Long
        Dim pEditLayers As IEditLayers
        Dim pFClass As IFeatureClass
        Dim fCursor As IFeatureCursor = Nothing
        Dim pFLayer As IFeatureLayer
        Dim pGeoData As IGeoDataset
        Dim pSR As ISpatialReference
        Dim pD As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pMouseCursor As IMouseCursor
        Dim pInvalidArea As IInvalidArea = Nothing
        Dim pApp As IApplication
        Dim bOpOpen As Boolean = False
        Try

            ' The merge engine is created on first use and kept on MapSession, so later drags
            ' reuse the same instance.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRun
            End If

            '
            ' Initialize global variable(s):
            m_bMouseDown = False
            bcheck = MapHelpers.EditSessionOK(m_pEditor)
            pApp = CType(MapSession.MxApplication, IApplication)
            pD = CType(pApp.Document, IMxDocument)
            pMap = pD.FocusMap

            pEditLayers = CType(m_pEditor, IEditLayers)
            ' The editor's current target layer supplies the feature class and spatial reference
            ' that the count check and the merge use.
            pFLayer = pEditLayers.CurrentLayer
            pFClass = pFLayer.FeatureClass
            pGeoData = CType(pFLayer, IGeoDataset)
            pSR = pGeoData.SpatialReference
            '
            lret = 1
            '
            m_pNewLineFeedback.MoveTo(m_pDisplayTransformation.ToMapPoint(X, Y))
            ' Stopping the feedback ends the rubber-band drawing; the line that is checked is
            ' built separately from the stored endpoints.
            Dim pLine As IPolyline = m_pNewLineFeedback.Stop

            m_pDestination = m_pDisplayTransformation.ToMapPoint(X, Y)
            '

            ' Set the normal mouse cursor.
            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
            pMouseCursor.SetCursor(2)
            '
            pInvalidArea = New ESRI.ArcGIS.Carto.InvalidArea
            ' Bound to the editor display, passed into the merge call and invalidated at the end
            ' so the affected part of the display redraws.
            pInvalidArea.Display = m_pEditor.Display
            lret = 2
            '
            m_pOrigin.SpatialReference = pMap.SpatialReference
            m_pDestination.SpatialReference = pMap.SpatialReference
            m_pOrigin.Project(pSR)
            m_pDestination.Project(pSR)


            lret = 3
            Dim pPolyLine As IPolyline


            '
            pPolyLine = New Polyline
            pPolyLine.FromPoint = m_pOrigin
            pPolyLine.ToPoint = m_pDestination

            lret = 4
            ' lret is a step marker added to the error message so a report shows how far the
            ' handler got; here it briefly holds the count instead.
            lret = GeoHelper.CountFeatures(pPolyLine, pFClass, pSR, ResourceStrings.GetString(266))
            ' The count must be exactly 2; a result of 1 or 3, for example, shows a message and
            ' returns before any edit operation opens, and Finally still releases the objects.
            If lret <> 2 Then
                Dim Msg = MsgBox(ResourceStrings.GetString(43770), MsgBoxStyle.OkOnly)
                Exit Sub
            End If

            lret = 5

            ' bOpOpen records an open operation, so the error handler aborts only an operation
            ' that was actually started.
            m_pEditor.StartOperation()
            bOpOpen = True

            lret = 6
            ' The merge result decides the outcome: True commits the operation under a named entry
            ' for undo, and False aborts it and discards its edits.
            bcheck = MapSession.GenFunRunner.ET_MergePolygons(pFLayer, m_pOrigin, m_pDestination, pInvalidArea, CType(MapSession.MxApplication, AppRef))

            lret = 7
            If bcheck Then
                m_pEditor.StopOperation(ResourceStrings.GetString(43912))
            Else
                m_pEditor.AbortOperation()
            End If
            ' Cleared once the operation is closed, so a failure in the table refresh or the
            ' redraw below does not abort a second time.
            bOpOpen = False

            Call TableRefresher.ET_RefreshTable(pFLayer)

            pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)

        Catch ex As Exception
            If bOpOpen Then
                bOpOpen = False
                m_pEditor.AbortOperation()
            End If
            Dim Msg = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & _
                             Err.Source & ResourceStrings.GetString(41468) & lret, MsgBoxStyle.OkOnly)
        Finally

            ' Runs on every exit, including the early return after the count check; the document
            ' and map are released through the helper and the other references are dropped.
            MapHelpers.ETReleaseObject(pD)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(fCursor)
            pMouseCursor = Nothing
            pEditLayers = Nothing
            pFLayer = Nothing
            pGeoData = Nothing
            pSR = Nothing
            pFClass = Nothing

        End Try
    End Sub

#End Region


End Class
End Namespace
