' Provides an ArcMap editing tool that moves a node shared by several line or polygon features as
' a single point. A press near the snapped pointer finds the current edit layer's features whose
' end points (lines) or vertices (polygons) lie inside a search box, records them in a COM record
' object and places a marker on the node. A second press on that marker starts a drag that
' stretches rubber lines from the neighbouring vertices to the pointer. Releasing the button hands
' the new location and the recorded features to the shared update routine inside one edit
' operation. The editor events decide whether the tool is enabled and which geometry path runs,
' and OnClick must cache the display objects before any mouse handling.
Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Math
Imports Support


Namespace EvdaTo
''' <summary>
''' The three GUIDs are the COM class, interface and event identifiers; they must match ClassId,
''' InterfaceId and EventsId below.
''' </summary>
<ComClass("fc51e677-7f69-4548-9347-fbe29b4eeb22", "9d7f27f7-af9f-4810-b5be-c98eea7b7c1f", "eb6ab4ce-bc48-4e37-ae3a-ecb330840e2d"), _
ProgId("RenveTia10.ETMoveSharedNode")>
Public NotInheritable Class ETMoveSharedNode
    Inherits BaseTool

    Public Const ClassId As String = "fc51e677-7f69-4548-9347-fbe29b4eeb22"
    Public Const InterfaceId As String = "9d7f27f7-af9f-4810-b5be-c98eea7b7c1f"
    Public Const EventsId As String = "eb6ab4ce-bc48-4e37-ae3a-ecb330840e2d"

    Private m_editor As IEditor

    ''' <summary>
    ''' Assigning the editor to this WithEvents field in OnCreate is what connects the
    ''' OnStartEditing and OnStopEditing handlers.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor

    ''' <summary>
    ''' Assigning the focus map to this field in OnClick connects the AfterDraw handler.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map

    Private m_bEnabled As Boolean
    'Edit
    Private m_refreshState As String
    Private m_activeview As IActiveView
    Private m_displayTrans As IDisplayTransformation
    Private pScreenDisplay As IScreenDisplay
    Private m_x, m_y As Integer
    Private tempanchorexists As Boolean
    ''' <summary>
    ''' Group of rubber-line feedbacks built by VertexLines. While it is not Nothing, OnMouseMove
    ''' drags it and Refresh redraws it. OnMouseUp and Deactivate clear it.
    ''' </summary>
    Private mindirty As IDisplayFeedback
    ''' <summary>
    ''' Marker on the chosen node. Nothing means no node is chosen yet, so the next press places one
    ''' rather than starting a drag.
    ''' </summary>
    Private m_anchorpoint As IAnchorPoint
    Private CurrentGFLFeatures As Object 'List of Features that Dragged
    ''' <summary>
    ''' True from a press on the marker until the release. Only then does OnMouseUp write the move.
    ''' </summary>
    Private m_dragging As Boolean
    ''' <summary>
    ''' True while the pointer is within m_clickTolerance of the marker; with m_dragging it selects
    ''' the vertex cursor.
    ''' </summary>
    Private m_vertexselected As Boolean
    Private m_clickTolerance As Double
    ''' <summary>
    ''' True sends the search and update through the polygon routines, False through the polyline
    ''' ones.
    ''' </summary>
    Private PolygonNode As Boolean
    Private m_SnapEnv As ISnapEnvironment
    ''' <summary>
    ''' Last pointer location in map coordinates after snapping. OnMouseDown and OnMouseUp use this
    ''' point, not their X and Y arguments.
    ''' </summary>
    Private p_emoverPoint As IPoint
    ''' <summary>
    ''' True while a snap agent mark drawn by InvertAgent is on screen and must be inverted again to
    ''' erase it.
    ''' </summary>
    Private bMouseMoved As Boolean
    ''' <summary>
    ''' Both cursors are built on first use in OnMouseMove and then reused.
    ''' </summary>
    Private m_vertexCursor As System.Windows.Forms.Cursor
    Private m_selectCursor As System.Windows.Forms.Cursor

    Sub New()
        MyBase.m_category = ResourceStrings.GetString(71)
        MyBase.m_caption = ResourceStrings.GetString(44631)
        MyBase.m_message = ResourceStrings.GetString(44664)
        MyBase.m_toolTip = ResourceStrings.GetString(44664)
        MyBase.m_name = ResourceStrings.GetString(44777) 'unique id, non-localizable
        MyBase.m_helpID = 1034
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.moveSharedNode1
        ' If the cursor image cannot be loaded, the error is swallowed and the base class cursor
        ' stays in effect.
        Try
            Dim pStream As New IO.MemoryStream(ImageResources.sel_new1)
            m_cursor = New System.Windows.Forms.Cursor(pStream)

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The registry key is the resource format string with the class GUID inserted;
        ' registration and unregistration build it the same way, so the same key is added and
        ' removed.
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(regKey)

    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)


        Try
            If Not hook Is Nothing Then
                ' Only an ArcMap application hook wires up the editor; any other hook disables the
                ' tool, and a Nothing hook changes nothing.
                If TypeOf (hook) Is IMxApplication Then
                    MapSession.MxApplication = hook
                    m_editor = EditorAccess.GetEditor()
                    ' The editor object is assigned to the Editor-typed WithEvents field, so its
                    ' start and stop editing events reach the handlers below.
                    m_pEditorEvents = m_editor

                    ' m_bEnabled still holds its default of False here, so the tool starts out
                    ' disabled.
                    MyBase.m_enabled = m_bEnabled
                    p_emoverPoint = New ESRI.ArcGIS.Geometry.Point
                    ' The editor also serves as the snap environment that OnMouseMove uses to snap
                    ' the pointer.
                    m_SnapEnv = m_editor

                Else
                    MyBase.m_enabled = False
                End If
            End If
        Catch b As Exception
            Dim qq As MsgBoxResult = MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try

    End Sub

    ''' <summary>
    ''' The tool is enabled only after the editor event handlers have set m_bEnabled.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bEnabled
        End Get

    End Property

    ''' <summary>
    ''' Re-checks the edit session and the current layer's shape type. m_bEnabled enables the tool and
    ''' PolygonNode selects the polygon or polyline path. Any error disables the tool.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Dim edit As IEditLayers
        Dim fc As IFeatureClass

        Try
            ' The check result becomes the enabled flag; the layer's shape type is read only when
            ' the check passes.
            m_bEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(4537))
            If m_bEnabled = True Then
                edit = m_editor
                ' With no current layer this line throws, and the catch disables the tool.
                fc = edit.CurrentLayer.FeatureClass

                ' Shape types other than polyline and polygon leave PolygonNode at its previous
                ' value.
                If fc.ShapeType = esriGeometryType.esriGeometryPolyline Then
                    PolygonNode = False
                ElseIf fc.ShapeType = esriGeometryType.esriGeometryPolygon Then
                    PolygonNode = True
                End If
            End If

        Catch d As Exception
            m_bEnabled = False
            Dim i As MsgBoxResult
            i = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546))
        End Try
    End Sub
    ''' <summary>
    ''' Performs the same check as m_pEditorEvents_OnStartEditing. On an error it reports the problem but leaves
    ''' m_bEnabled unchanged.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        Dim edit As IEditLayers
        Dim fc As IFeatureClass

        Try
            m_bEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(4537))
            If m_bEnabled = True Then
                edit = m_editor
                ' A failure here only shows a message, so m_bEnabled keeps whatever the check
                ' above set.
                fc = edit.CurrentLayer.FeatureClass

                If fc.ShapeType = esriGeometryType.esriGeometryPolyline Then
                    PolygonNode = False
                ElseIf fc.ShapeType = esriGeometryType.esriGeometryPolygon Then
                    PolygonNode = True
                End If
            End If

        Catch d As Exception
            Dim i As MsgBoxResult
            i = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629))
        End Try
    End Sub
    Private Sub m_pActiveViewEvents_AfterDraw(ByVal display As IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            ' When the state matches resource 94, the view is refreshed once and the state is
            ' moved to resource 101, so later draws do not refresh again until it is reset.
            If m_refreshState = ResourceStrings.GetString(94) Then
                m_activeview.Refresh()
                m_refreshState = ResourceStrings.GetString(101)  'removes flickering effect from attribute boxes in new layers
            End If
        Catch b As Exception
            Dim q As MsgBoxResult
            q = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698))
        End Try
    End Sub


    Public Overrides Sub OnClick()
        Dim pApp As IApplication
        Dim m_document As IMxDocument
        ' OnClick must run before any mouse handler: pScreenDisplay is used by OnMouseMove and
        ' AnchorPoints, and m_activeview by Deactivate and AfterDraw.
        pApp = MapSession.MxApplication
        m_document = CType(pApp.Document, IMxDocument)
        m_activeview = m_document.FocusMap
        m_displayTrans = m_activeview.ScreenDisplay.DisplayTransformation
        ' Hooks this map's AfterDraw event through the WithEvents field.
        m_pActiveViewEvents = m_document.FocusMap
        pScreenDisplay = m_activeview.ScreenDisplay
        ' The document search tolerance becomes the hit radius for testing the pointer against the
        ' marker.
        m_clickTolerance = m_document.SearchTolerance

    End Sub


    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        ' Returning True reports the context menu as handled, so a right-click with this tool
        ' shows no other menu.
        Return True

    End Function
    Public Overrides Function Deactivate() As Boolean
        ' Refreshing the view clears the marker and the rubber lines drawn by this tool before its
        ' state is dropped.
        m_activeview.Refresh()
        mindirty = Nothing
        m_anchorpoint = Nothing
        m_dragging = False
        tempanchorexists = False
        pScreenDisplay = Nothing
        CurrentGFLFeatures = Nothing

        ' Inverting the agent again at its last position erases the mark OnMouseMove left on
        ' screen.
        If bMouseMoved = True Then
            m_editor.InvertAgent(p_emoverPoint, 0)
        End If
        bMouseMoved = False

        Return True

    End Function
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub
    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim tempPnt As IPoint

        Dim pApp As IApplication
        Dim m_document As IMxDocument = Nothing
        Dim m_map As IMap = Nothing
        Dim pEditor As IEditor
        Dim edit As IEditLayers
        Dim fc As IFeatureClass
        Dim pActiveView As IActiveView
        Dim pFeatLayer As IFeatureLayer

        Dim searchgeom As IEnvelope
        Dim gds As IGeoDataset
        Dim pSpatialReference As ISpatialReference
        Dim moveFCur As IFeatureCursor = Nothing
        Dim featureCount As Integer
        Dim success As Boolean
        Dim anchorPts As IPointCollection

        Dim tempenvl As IRubberBand
        Dim gfl As Object
        Dim pMouseCursor As IMouseCursor

        Dim invalidArea As IInvalidArea
        Dim returnPoint As IPoint
        Try
            ' The shared runner is created on demand here and in OnMouseUp, so either handler can
            ' be first to need it.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRun
            End If
            pEditor = EditorAccess.GetEditor()

            tempanchorexists = True


            pApp = CType(MapSession.MxApplication, IApplication)
            m_document = CType(pApp.Document, IMxDocument)
            m_map = CType(m_document.FocusMap, IMap)
            pActiveView = m_map

            edit = m_editor
            pFeatLayer = edit.CurrentLayer
            fc = pFeatLayer.FeatureClass


            gds = CType(fc, IGeoDataset)
            pSpatialReference = gds.SpatialReference
            ' The search is centred on the last snapped pointer position from OnMouseMove.
            returnPoint = p_emoverPoint
            searchgeom = returnPoint.Envelope
            ' The box is grown by the search tolerance in map coordinates, then projected to the
            ' layer's spatial reference so that it is compared with feature coordinates in the
            ' same system.
            searchgeom.Expand(m_document.SearchTolerance, m_document.SearchTolerance, False)
            searchgeom.SpatialReference = m_map.SpatialReference
            searchgeom.Project(pSpatialReference)
            featureCount = GeoHelper.CountFeatures(searchgeom, fc, pSpatialReference, ResourceStrings.GetString(266))



            ' No feature near the pointer resets the node state and ends the press; Finally still
            ' runs.
            If featureCount = 0 Then
                m_anchorpoint = Nothing
                tempanchorexists = False
                m_dragging = False
                m_document.ActiveView.Refresh()
                Exit Sub
            End If
            moveFCur = GeoHelper.GetFeatureCursor(searchgeom, fc, pSpatialReference, ResourceStrings.GetString(266), ResourceStrings.GetString(287))


            ' The record object is created from a ProgID held in resources. The two Establish
            ' functions fill it through AddRecord and read RecordCount.
            gfl = CreateObject(ResourceStrings.GetString(517))

            ' Collects the neighbouring vertices that become the fixed ends of the rubber lines;
            ' it is rebuilt on every press.
            anchorPts = New ESRI.ArcGIS.Geometry.Multipoint
            tempPnt = Nothing


            If PolygonNode = True Then
                success = EstablishSharedNodePolygon(moveFCur, searchgeom, gfl, anchorPts, tempPnt)

            Else

                success = EstablishSharedNode(moveFCur, searchgeom, gfl, anchorPts, tempPnt)
            End If


            ' Features were found but none had a node in the box, so the same reset as the empty
            ' case applies.
            If success = False Then
                m_anchorpoint = Nothing
                tempanchorexists = False
                m_dragging = False
                m_document.ActiveView.Refresh()
                Exit Sub
            Else
                ' Kept for OnMouseUp, which passes these records to the update routine.
                CurrentGFLFeatures = gfl

                ' First press: only the marker is placed at the node found; the drag does not
                ' start yet.
                If m_anchorpoint Is Nothing Then
                    AnchorPoints(tempPnt)

                Else


                    ' A later press within m_clickTolerance of the marker starts the drag, using
                    ' the neighbour points gathered by this press.
                    If m_anchorpoint.HitTest(returnPoint, m_clickTolerance) Then '  - This is very important, otherwise it will not deselect the vertex
                        VertexLines(anchorPts) '  - When active and you hit once, then it stays active
                        m_vertexselected = True
                        m_dragging = True


                    Else
                        ' A press away from the marker drops it, so the following press places a
                        ' new one.
                        m_anchorpoint = Nothing
                    End If

                End If

            End If


        Catch ex As Exception
            Dim str() As String = {ResourceStrings.GetString(339), CStr(Err.Number), ResourceStrings.GetString(352), Err.Description, ResourceStrings.GetString(357), Err.Source, ResourceStrings.GetString(4765)}
            Dim q As MsgBoxResult = MsgBox(String.Concat(str))
        Finally
            ' Finally also runs for both Exit Sub paths, so the document, map and cursor are
            ' handed to MapHelpers.ETReleaseObject on every exit.
            MapHelpers.ETReleaseObject(m_document)
            MapHelpers.ETReleaseObject(m_map)
            MapHelpers.ETReleaseObject(moveFCur)

            pEditor = Nothing
            pActiveView = Nothing
            searchgeom = Nothing
            tempenvl = Nothing
            edit = Nothing
            pFeatLayer = Nothing
            fc = Nothing
            pSpatialReference = Nothing
            invalidArea = Nothing
            pMouseCursor = Nothing
            gds = Nothing


        End Try
    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim p As Long

        Dim ptnew As IPoint
        Dim stm As System.IO.MemoryStream
        Dim stm1 As System.IO.MemoryStream

        Try

            ' The vertex cursor shows while dragging or hovering over the marker, and the
            ' selection cursor shows otherwise.
            If m_dragging = True Or m_vertexselected = True Then
                If m_vertexCursor Is Nothing Then
                    stm = New System.IO.MemoryStream(ImageResources.VertexEdit)
                    m_vertexCursor = New System.Windows.Forms.Cursor(stm)
                    stm.Dispose()
                End If
                m_cursor = m_vertexCursor
            Else
                If m_selectCursor Is Nothing Then
                    stm1 = New System.IO.MemoryStream(ImageResources.sel_new1)
                    m_selectCursor = New System.Windows.Forms.Cursor(stm1)
                    stm1.Dispose()
                End If
                m_cursor = m_selectCursor
            End If
            m_x = X
            m_y = Y

            ' p records the last step reached (1, 11, 12, 13, 2) and is appended to the error
            ' message, so a failure can be placed within this handler.
            p = 1

            ' Inverting the agent at the old point erases it before it is drawn at the new one.
            If bMouseMoved = True Then
                m_editor.InvertAgent(p_emoverPoint, 0)
            End If

            bMouseMoved = True
            p = 11
            ' Converts the pixel position to map coordinates using the display cached by OnClick.
            p_emoverPoint = pScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            p = 12

            ' SnapPoint moves p_emoverPoint in place onto the snapped location, so all later uses
            ' see the snapped point.
            m_SnapEnv.SnapPoint(p_emoverPoint)

            p = 13

            ' Draws the agent at the snapped point. Because bMouseMoved is now True, the next move
            ' or Deactivate erases it.
            m_editor.InvertAgent(p_emoverPoint, 0)


            p = 2

            ptnew = p_emoverPoint

            If Not m_anchorpoint Is Nothing Then

                ' Updates the hover flag on every move, so the cursor changes as the pointer
                ' enters or leaves the marker.
                If m_anchorpoint.HitTest(ptnew, m_clickTolerance) = True Then
                    m_vertexselected = True
                Else
                    m_vertexselected = False
                End If
                ' Button 1 is the left button. While it is held during a drag, the marker and the
                ' free ends of all rubber lines follow the pointer. Any other button state ends
                ' the drag flag.
                If Button = 1 Then
                    If m_dragging = True Then
                        m_anchorpoint.MoveTo(ptnew, pScreenDisplay)
                        If Not mindirty Is Nothing Then
                            mindirty.MoveTo(ptnew)

                        End If
                    End If

                Else
                    m_dragging = False

                End If
            End If


        Catch b As Exception
            Dim str() As String = {ResourceStrings.GetString(339), CStr(Err.Number), ResourceStrings.GetString(352), Err.Description, ResourceStrings.GetString(357), Err.Source, ResourceStrings.GetString(44257), CStr(p)}
            Dim q As MsgBoxResult = MsgBox(String.Concat(str))
        End Try
    End Sub
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim edit As IEditLayers
        Dim fc As IFeatureClass
        Dim m_document As IMxDocument = Nothing
        Dim m_map As IMap = Nothing
        Dim success As Boolean
        Dim pActiveView As IActiveView
        Dim pFeatLayer As IFeatureLayer
        Dim searchgeom As IEnvelope
        Dim gds As IGeoDataset
        Dim pSpatialReference As ISpatialReference
        Dim moveFCur As IFeatureCursor = Nothing
        Dim ptnew As IPoint
        Dim opOpen As Boolean = False

        Try
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRun
            End If

            ' Reset at the start of every release, whether or not a move follows.
            tempanchorexists = False


            Dim pApp As IApplication
            pApp = CType(MapSession.MxApplication, IApplication)
            m_document = CType(pApp.Document, IMxDocument)
            m_map = CType(m_document.FocusMap, IMap)
            pActiveView = m_map

            edit = m_editor
            pFeatLayer = edit.CurrentLayer
            fc = pFeatLayer.FeatureClass
            gds = CType(fc, IGeoDataset)
            pSpatialReference = gds.SpatialReference
            ' ptnew is a copy of p_emoverPoint. Projecting it below leaves p_emoverPoint in map
            ' coordinates.
            ptnew = CType(CType(p_emoverPoint, IClone).Clone(), IPoint)
            ' The point is tagged with the map's spatial reference and projected into the layer's
            ' reference, the same conversion OnMouseDown applies to its search box.
            ptnew.SpatialReference = m_map.SpatialReference
            ptnew.Project(pSpatialReference)
            ' Without a drag in progress, a release only clears the feedback and refreshes the
            ' view.
            If m_dragging = True Then
                ' opOpen records that an operation is open, so the catch aborts only an operation
                ' that was started and not yet stopped.
                m_editor.StartOperation()
                opOpen = True

                ' PolygonNode is set from the current layer's shape type by the editor event
                ' handlers. A layer that is neither polyline nor polygon leaves the previous
                ' value.
                If PolygonNode = True Then
                    success = MapSession.GenFunRunner.ET_UpdateSharedPolygon(fc, ptnew, CurrentGFLFeatures, MapSession.MxApplication)
                Else
                    success = MapSession.GenFunRunner.ET_UpdateShared(fc, ptnew, CurrentGFLFeatures, MapSession.MxApplication)
                End If

                ' The resource text passed here labels the operation in the editor's undo history.
                m_editor.StopOperation(ResourceStrings.GetString(44294))
                opOpen = False


                ' Lets attribute tables showing this layer pick up the changed features.
                TableRefresher.ET_RefreshTable(pFeatLayer)

                ' Clearing the drag state and the marker means the next press starts again by
                ' placing a new marker.
                m_dragging = False
                m_vertexselected = False
                m_anchorpoint = Nothing
            End If

            If Not mindirty Is Nothing Then

                ' The feedback gets a final redraw and is released; the view refresh that follows
                ' repaints the map with the edited geometry.
                mindirty.Refresh(0)

                mindirty = Nothing

            End If
            m_document.ActiveView.Refresh()

        Catch b As Exception
            If opOpen = True Then
                ' Aborting rolls back whatever the update routine wrote before the error.
                m_editor.AbortOperation()
            End If
            Dim s() As String = {ResourceStrings.GetString(339), CStr(Err.Number), ResourceStrings.GetString(352), Err.Description, ResourceStrings.GetString(357), Err.Source, ResourceStrings.GetString(44329)}
            MsgBox(String.Concat(s))
        Finally


            MapHelpers.ETReleaseObject(m_document)
            MapHelpers.ETReleaseObject(m_map)
            MapHelpers.ETReleaseObject(moveFCur)
            pActiveView = Nothing
            searchgeom = Nothing
            edit = Nothing
            pFeatLayer = Nothing
            fc = Nothing
            pSpatialReference = Nothing
            gds = Nothing
            ptnew = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Called to repaint the tool. It redraws the snap agent, the marker and the rubber lines so
    ''' they survive a window repaint.
    ''' </summary>
    Public Overrides Sub Refresh(ByVal hDC As Integer)
        Dim pApp As IApplication
        Dim m_document As IMxDocument

        pApp = CType(MapSession.MxApplication, IApplication)
        m_document = CType(pApp.Document, IMxDocument)
        Try

            m_editor.InvertAgent(p_emoverPoint, hDC)


            If Not m_anchorpoint Is Nothing Then
                ' Drawing without the screen cache puts the marker straight onto the window, over
                ' the cached map.
                pScreenDisplay.StartDrawing(pScreenDisplay.hDC, CShort(esriScreenCache.esriNoScreenCache))
                m_anchorpoint.Draw(pScreenDisplay)
                pScreenDisplay.FinishDrawing()
            End If
            If Not mindirty Is Nothing Then
                mindirty.Refresh(hDC)
            End If

        Catch ex As System.Exception
        Finally
            MapHelpers.ETReleaseObject(m_document)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the node marker as a purple circle 8 points across and moves it to ptnew. It needs
    ''' pScreenDisplay, which OnClick sets.
    ''' </summary>
    Private Sub AnchorPoints(ByVal ptnew As IPoint)

        Try
            Dim sms As ISimpleMarkerSymbol
            Dim sColor As IRgbColor

            sms = New SimpleMarkerSymbol
            sColor = New RgbColor

            sColor.Red = 200
            sColor.Green = 0
            sColor.Blue = 200

            sms.Style = esriSimpleMarkerStyle.esriSMSCircle

            sms.Size = 8
            sms.Color = sColor

            m_anchorpoint = New AnchorPoint
            m_anchorpoint.Symbol = sms
            ' MoveTo both positions and draws the marker; later hit tests in OnMouseDown and
            ' OnMouseMove compare the pointer with this position.
            m_anchorpoint.MoveTo(ptnew, pScreenDisplay)

        Catch g As Exception
            MsgBox(Err.Description & ResourceStrings.GetString(44402))
        End Try
    End Sub
    ''' <summary>
    ''' Builds one rubber line per neighbour point, each started at that point. The lines are added
    ''' to a group feedback, so one MoveTo in OnMouseMove drags all their free ends. The group is
    ''' built only while mindirty is Nothing. For example, a node shared by three long polylines
    ''' yields three neighbours and Case 3. A count of zero or above eight matches no case, so the
    ''' group stays empty.
    ''' </summary>
    Private Sub VertexLines(ByVal anchorPts As IPointCollection)
        Dim incount As Integer
        Dim NewLinefb1 As INewLineFeedback
        Dim NewLinefb2 As INewLineFeedback
        Dim NewLinefb3 As INewLineFeedback
        Dim NewLinefb4 As INewLineFeedback
        Dim NewLinefb5 As INewLineFeedback
        Dim NewLinefb6 As INewLineFeedback
        Dim NewLinefb7 As INewLineFeedback
        Dim NewLinefb8 As INewLineFeedback
        Dim gfeedbackSet As ISet


        'Vertices Selected
        If mindirty Is Nothing Then

            mindirty = New GroupFeedback
            gfeedbackSet = CType(mindirty, ESRI.ArcGIS.esriSystem.ISet)

            incount = anchorPts.PointCount
            Select Case incount
                Case 1

                    NewLinefb1 = New NewLineFeedback
                    NewLinefb1.Start(anchorPts.Point(0))
                    gfeedbackSet.Add(NewLinefb1)



                Case 2

                    NewLinefb1 = New NewLineFeedback
                    NewLinefb1.Start(anchorPts.Point(0))
                    gfeedbackSet.Add(NewLinefb1)

                    NewLinefb2 = New NewLineFeedback
                    NewLinefb2.Start(anchorPts.Point(1))
                    gfeedbackSet.Add(NewLinefb2)

                Case 3
                    NewLinefb1 = New NewLineFeedback
                    NewLinefb1.Start(anchorPts.Point(0))
                    gfeedbackSet.Add(NewLinefb1)

                    NewLinefb2 = New NewLineFeedback
                    NewLinefb2.Start(anchorPts.Point(1))
                    gfeedbackSet.Add(NewLinefb2)

                    NewLinefb3 = New NewLineFeedback
                    NewLinefb3.Start(anchorPts.Point(2))
                    gfeedbackSet.Add(NewLinefb3)

                Case 4

                    NewLinefb1 = New NewLineFeedback
                    NewLinefb1.Start(anchorPts.Point(0))
                    gfeedbackSet.Add(NewLinefb1)

                    NewLinefb2 = New NewLineFeedback
                    NewLinefb2.Start(anchorPts.Point(1))
                    gfeedbackSet.Add(NewLinefb2)

                    NewLinefb3 = New NewLineFeedback
                    NewLinefb3.Start(anchorPts.Point(2))
                    gfeedbackSet.Add(NewLinefb3)

                    NewLinefb4 = New NewLineFeedback
                    NewLinefb4.Start(anchorPts.Point(3))
                    gfeedbackSet.Add(NewLinefb4)

                Case 5

                    NewLinefb1 = New NewLineFeedback
                    NewLinefb1.Start(anchorPts.Point(0))
                    gfeedbackSet.Add(NewLinefb1)

                    NewLinefb2 = New NewLineFeedback
                    NewLinefb2.Start(anchorPts.Point(1))
                    gfeedbackSet.Add(NewLinefb2)

                    NewLinefb3 = New NewLineFeedback
                    NewLinefb3.Start(anchorPts.Point(2))
                    gfeedbackSet.Add(NewLinefb3)

                    NewLinefb4 = New NewLineFeedback
                    NewLinefb4.Start(anchorPts.Point(3))
                    gfeedbackSet.Add(NewLinefb4)

                    NewLinefb5 = New NewLineFeedback
                    NewLinefb5.Start(anchorPts.Point(4))
                    gfeedbackSet.Add(NewLinefb5)

                Case 6

                    NewLinefb1 = New NewLineFeedback
                    NewLinefb1.Start(anchorPts.Point(0))
                    gfeedbackSet.Add(NewLinefb1)

                    NewLinefb2 = New NewLineFeedback
                    NewLinefb2.Start(anchorPts.Point(1))
                    gfeedbackSet.Add(NewLinefb2)

                    NewLinefb3 = New NewLineFeedback
                    NewLinefb3.Start(anchorPts.Point(2))
                    gfeedbackSet.Add(NewLinefb3)

                    NewLinefb4 = New NewLineFeedback
                    NewLinefb4.Start(anchorPts.Point(3))
                    gfeedbackSet.Add(NewLinefb4)

                    NewLinefb5 = New NewLineFeedback
                    NewLinefb5.Start(anchorPts.Point(4))
                    gfeedbackSet.Add(NewLinefb5)

                    NewLinefb6 = New NewLineFeedback
                    NewLinefb6.Start(anchorPts.Point(5))
                    gfeedbackSet.Add(NewLinefb6)

                Case 7

                    NewLinefb1 = New NewLineFeedback
                    NewLinefb1.Start(anchorPts.Point(0))
                    gfeedbackSet.Add(NewLinefb1)

                    NewLinefb2 = New NewLineFeedback
                    NewLinefb2.Start(anchorPts.Point(1))
                    gfeedbackSet.Add(NewLinefb2)

                    NewLinefb3 = New NewLineFeedback
                    NewLinefb3.Start(anchorPts.Point(2))
                    gfeedbackSet.Add(NewLinefb3)

                    NewLinefb4 = New NewLineFeedback
                    NewLinefb4.Start(anchorPts.Point(3))
                    gfeedbackSet.Add(NewLinefb4)

                    NewLinefb5 = New NewLineFeedback
                    NewLinefb5.Start(anchorPts.Point(4))
                    gfeedbackSet.Add(NewLinefb5)

                    NewLinefb6 = New NewLineFeedback
                    NewLinefb6.Start(anchorPts.Point(5))
                    gfeedbackSet.Add(NewLinefb6)

                    NewLinefb7 = New NewLineFeedback
                    NewLinefb7.Start(anchorPts.Point(6))
                    gfeedbackSet.Add(NewLinefb7)


                Case 8


                    NewLinefb1 = New NewLineFeedback
                    NewLinefb1.Start(anchorPts.Point(0))
                    gfeedbackSet.Add(NewLinefb1)

                    NewLinefb2 = New NewLineFeedback
                    NewLinefb2.Start(anchorPts.Point(1))
                    gfeedbackSet.Add(NewLinefb2)

                    NewLinefb3 = New NewLineFeedback
                    NewLinefb3.Start(anchorPts.Point(2))
                    gfeedbackSet.Add(NewLinefb3)

                    NewLinefb4 = New NewLineFeedback
                    NewLinefb4.Start(anchorPts.Point(3))
                    gfeedbackSet.Add(NewLinefb4)

                    NewLinefb5 = New NewLineFeedback
                    NewLinefb5.Start(anchorPts.Point(4))
                    gfeedbackSet.Add(NewLinefb5)

                    NewLinefb6 = New NewLineFeedback
                    NewLinefb6.Start(anchorPts.Point(5))
                    gfeedbackSet.Add(NewLinefb6)


                    NewLinefb7 = New NewLineFeedback
                    NewLinefb7.Start(anchorPts.Point(6))
                    gfeedbackSet.Add(NewLinefb7)


                    NewLinefb8 = New NewLineFeedback
                    NewLinefb8.Start(anchorPts.Point(7))
                    gfeedbackSet.Add(NewLinefb8)


            End Select
            ' The group must be given the screen display before its MoveTo calls in OnMouseMove
            ' can draw.
            mindirty.Display = pScreenDisplay

        End If
    End Sub
    ''' <summary>
    ''' Walks the cursor and, for each polyline with an end inside the box, adds a record for its
    ''' OID tagged by which end matched, and adds that end's neighbouring vertex to newpnts. For
    ''' example, with 5 vertices and only the from point inside, the tag is resource 44438 and the
    ''' neighbour is Point(1). With both ends inside, Point(1) and Point(3), which is PointCount -
    ''' 2, are added. origpnt ends as the node of the last matching feature. It returns True when at
    ''' least one record exists.
    ''' </summary>
    Private Function EstablishSharedNode(ByVal pFCur As IFeatureCursor, ByVal pExtent As IEnvelope, ByRef clickedfeatures As Object, ByVal newpnts As IPointCollection, ByRef origpnt As IPoint) As Boolean
        'Only MoveShared
        Dim pFeat As IFeature
        Dim pRelOp As IRelationalOperator
        Dim pPolyline As IPolyline
        Dim pPointcol As IPointCollection
        Dim sfromPt As IPoint
        Dim stoPt As IPoint
        Dim collectionPoint As IPoint

        Try


            ' The search envelope serves as the relational operator for the Contains tests on each
            ' end point.
            pRelOp = pExtent


            pFeat = pFCur.NextFeature

            Do Until pFeat Is Nothing

                ' ShapeCopy gives a separate geometry, so reading it cannot alter the feature.
                pPolyline = pFeat.ShapeCopy
                pPointcol = pPolyline

                sfromPt = pPolyline.FromPoint
                stoPt = pPolyline.ToPoint

                ' More than two vertices means interior vertices exist next to each end; a
                ' two-vertex line has only the opposite end as its neighbour.
                If pPointcol.PointCount > 2 Then
                    If pRelOp.Contains(sfromPt) And pRelOp.Contains(stoPt) Then
                        clickedfeatures.AddRecord(pFeat.OID, ResourceStrings.GetString(44433))
                        collectionPoint = pPointcol.Point(1)
                        newpnts.AddPoint(collectionPoint)
                        collectionPoint = pPointcol.Point(pPointcol.PointCount - 2)
                        newpnts.AddPoint(collectionPoint)
                        origpnt = sfromPt
                    ElseIf pRelOp.Contains(sfromPt) Then
                        clickedfeatures.AddRecord(pFeat.OID, ResourceStrings.GetString(44438))
                        collectionPoint = pPointcol.Point(1)
                        newpnts.AddPoint(collectionPoint)
                        origpnt = sfromPt
                    ElseIf pRelOp.Contains(stoPt) Then
                        clickedfeatures.AddRecord(pFeat.OID, ResourceStrings.GetString(44441))
                        collectionPoint = pPointcol.Point(pPointcol.PointCount - 2)
                        newpnts.AddPoint(collectionPoint)
                        origpnt = stoPt
                    End If
                Else
                    If pRelOp.Contains(sfromPt) And pRelOp.Contains(stoPt) Then
                        clickedfeatures.AddRecord(pFeat.OID, ResourceStrings.GetString(44433))
                        ' A two-vertex line with both ends in the box is still recorded, but it
                        ' adds no neighbour and a message is shown.
                        MsgBox(ResourceStrings.GetString(44444))
                        origpnt = sfromPt
                    ElseIf pRelOp.Contains(sfromPt) Then
                        clickedfeatures.AddRecord(pFeat.OID, ResourceStrings.GetString(44438))
                        newpnts.AddPoint(stoPt)
                        origpnt = sfromPt
                    ElseIf pRelOp.Contains(stoPt) Then
                        clickedfeatures.AddRecord(pFeat.OID, ResourceStrings.GetString(44441))
                        newpnts.AddPoint(sfromPt)
                        origpnt = stoPt
                    End If
                End If

                pFeat = pFCur.NextFeature
            Loop
            ' The result depends only on the record count, so a feature recorded on an earlier
            ' call also counts.
            If clickedfeatures.RecordCount = 0 Then
                EstablishSharedNode = False
            Else
                EstablishSharedNode = True
            End If


        Catch h As Exception
            MsgBox(Err.Description & ResourceStrings.GetString(44600))
            EstablishSharedNode = False

        Finally
            pFeat = Nothing
            pRelOp = Nothing
            pPolyline = Nothing
            pPointcol = Nothing
            sfromPt = Nothing
            stoPt = Nothing
            collectionPoint = Nothing


        End Try

    End Function
    ''' <summary>
    ''' Scans every vertex of every ring of each polygon. Each vertex inside the box adds its two
    ''' ring neighbours to newpnts, skipping any coordinate pair already added. Each feature is
    ''' recorded once, with the ring and vertex index of its first match. For example, with a closed
    ''' ring of 5 points, where Point(4) equals Point(0), a match at k = 2 adds Point(1) and
    ''' Point(3). A match at k = 0 adds Point(1) and Point(3) as well, and the repeat match at k = 4
    ''' adds nothing new.
    ''' </summary>
    Private Function EstablishSharedNodePolygon(ByVal pFCur As IFeatureCursor, ByVal pExtent As IEnvelope, ByRef clickedfeatures As Object, ByVal newpnts As IPointCollection, ByRef origpnt As IPoint) As Boolean
        Dim pFeat As IFeature
        Dim pRelOp As IRelationalOperator
        Dim pSearchgeom As IGeometryCollection
        Dim pPolygon As IPolygon
        Dim pRing As IRing
        Dim pPointcol As IPointCollection
        Dim ptpoly As IPoint
        Dim collectionPoint As IPoint

        Dim k As Integer
        Dim i As Integer
        Dim ringIndex As Long
        Dim vertexIndex As Long
        Dim alresadded As New List(Of String)

        Try


            pRelOp = pExtent
            pFeat = pFCur.NextFeature

            Do Until pFeat Is Nothing
                pPolygon = pFeat.ShapeCopy
                pSearchgeom = pPolygon
                For i = 0 To pSearchgeom.GeometryCount - 1
                    pRing = pSearchgeom.Geometry(i)
                    ' Rings of zero length are skipped, so their vertices are never tested.
                    If pRing.Length > 0 Then
                        pPointcol = pRing
                        For k = 0 To pPointcol.PointCount - 1
                            ptpoly = pPointcol.Point(k)
                            If pRelOp.Contains(ptpoly) Then
                                ringIndex = i
                                vertexIndex = k

                                ' The first and last points of a closed ring are the same
                                ' location, so both take the ring's second and second-to-last
                                ' points as neighbours.
                                If k = 0 Or k = pPointcol.PointCount - 1 Then
                                    collectionPoint = pPointcol.Point(1)  'Between First and Second
                                    ' The key is X and Y joined by a resource separator; matching
                                    ' keys stop a neighbour shared by several matched vertices or
                                    ' features from getting a second rubber line.
                                    If Not alresadded.Contains(CStr(collectionPoint.X) & ResourceStrings.GetString(12401) & CStr(collectionPoint.Y)) Then
                                        newpnts.AddPoint(collectionPoint)
                                        alresadded.Add(CStr(collectionPoint.X) & ResourceStrings.GetString(12401) & CStr(collectionPoint.Y))
                                    End If

                                    collectionPoint = pPointcol.Point(pPointcol.PointCount - 2)  'Between Second-To-Last and Last
                                    If Not alresadded.Contains(CStr(collectionPoint.X) & ResourceStrings.GetString(12401) & CStr(collectionPoint.Y)) Then
                                        newpnts.AddPoint(collectionPoint)
                                        alresadded.Add(CStr(collectionPoint.X) & ResourceStrings.GetString(12401) & CStr(collectionPoint.Y))
                                    End If
                                Else

                                    collectionPoint = pPointcol.Point(k - 1)  'Left
                                    If Not alresadded.Contains(CStr(collectionPoint.X) & ResourceStrings.GetString(12401) & CStr(collectionPoint.Y)) Then
                                        newpnts.AddPoint(collectionPoint)
                                        alresadded.Add(CStr(collectionPoint.X) & ResourceStrings.GetString(12401) & CStr(collectionPoint.Y))
                                    End If

                                    collectionPoint = pPointcol.Point(k + 1) 'Right
                                    If Not alresadded.Contains(CStr(collectionPoint.X) & ResourceStrings.GetString(12401) & CStr(collectionPoint.Y)) Then
                                        newpnts.AddPoint(collectionPoint)
                                        alresadded.Add(CStr(collectionPoint.X) & ResourceStrings.GetString(12401) & CStr(collectionPoint.Y))
                                    End If

                                End If

                                ' The record object's property named by resource 558 is read for
                                ' this OID. Only when it is False is the feature recorded and
                                ' origpnt moved to this vertex, so later matches on the same
                                ' feature only add neighbours.
                                If Not CallByName(clickedfeatures, ResourceStrings.GetString(558), CallType.Get, pFeat.OID) Then
                                    clickedfeatures.AddRecord(pFeat.OID, CStr(ringIndex) & ResourceStrings.GetString(12401) & CStr(vertexIndex))
                                    origpnt = ptpoly
                                End If

                            End If
                        Next k
                    End If
                Next i

                pFeat = pFCur.NextFeature
            Loop
            ' Success means at least one feature was recorded; it does not check how many
            ' neighbours were found.
            If clickedfeatures.RecordCount = 0 Then
                EstablishSharedNodePolygon = False
            Else
                EstablishSharedNodePolygon = True
            End If

        Catch h As Exception
            MsgBox(Err.Description)
            EstablishSharedNodePolygon = False

        Finally
            pFeat = Nothing
            pRelOp = Nothing
            pSearchgeom = Nothing
            pPolygon = Nothing
            pPointcol = Nothing
            ptpoly = Nothing
            collectionPoint = Nothing


        End Try

    End Function

End Class

End Namespace
