' Provides an ArcMap editing tool that lets the user sketch a snapped polyline and reshape a
' single feature of the editor's current layer with it. OnMouseMove turns the cursor into a
' snapped map point and draws the editor's snap agent there. OnMouseDown adds that point to a
' rubber-band line feedback, and OnDblClick ends the sketch and runs the reshape inside an edit
' operation. The enabled state follows editor events. OnClick must run before the mouse handlers,
' because it caches the display transformation and screen display they use, and m_pLineFeedback
' being set marks a sketch in progress.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports System
Imports System.IO
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Support

Namespace EvdaTo
''' <summary>
''' The three GUID constants below give the tool its COM identity, and the ProgId is the name under
''' which ArcMap can create it.
''' </summary>
<ComClass(ETReshapePolyline.ClassId, ETReshapePolyline.InterfaceId, ETReshapePolyline.EventsId), ProgId("RenveTia10.ETReshapePolyline")> _
Public NotInheritable Class ETReshapePolyline
    Inherits BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' Changing any of these GUIDs gives the class a new COM identity, so it no longer matches an
    ''' existing registration.
    ''' </summary>
    Public Const ClassId As String = "5116ad3a-ffb4-4fa0-8911-cf9edbb8314e"
    Public Const InterfaceId As String = "bff0b4b1-e095-4a57-a5b2-61d8560e9114"
    Public Const EventsId As String = "00ec80ec-8f14-41fc-b3d4-a20f758d67e0"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM. ComVisible(False) keeps this helper itself out
    ''' of the COM interface.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        ArcGISCategoryUnregistration(registerType)

    End Sub

    ''' <summary>
    ''' Inserts the class GUID into a key format taken from the resource table and adds that key to
    ''' the MxCommands component category, so ArcMap lists the tool among its commands.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        Dim sKey As String = String.Format(ResourceStrings.getString(1), registerType.GUID)
        MxCommands.Register(sKey)

    End Sub

    ''' <summary>
    ''' Must build the key exactly as ArcGISCategoryRegistration does, or the registered category
    ''' entry would not be found and removed.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        Dim sKey As String = String.Format(ResourceStrings.getString(1), registerType.GUID)
        MxCommands.Unregister(sKey)

    End Sub

#End Region

#Region "Private Variables"
    ''' <summary>
    ''' The same editor is also held as m_pEditorEvents through the Editor class type, so that
    ''' WithEvents can bind its OnStartEditing and OnCurrentLayerChanged events.
    ''' </summary>
    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    ''' <summary>
    ''' Receives AfterDraw from the focus map. It is only assigned in OnClick, so
    ''' ActiveViewAfterDraw never runs before the tool is first clicked.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map
    ''' <summary>
    ''' Backing value for Enabled. It stays False until an editor event recomputes it.
    ''' </summary>
    Private m_bEnabled As Boolean
    ''' <summary>
    ''' Compared with a resource marker in ActiveViewAfterDraw to decide on one extra view refresh.
    ''' </summary>
    Private m_sRefreshState As String
    Private m_pActiveView As ESRI.ArcGIS.Carto.IActiveView
    ''' <summary>
    ''' Cached in OnClick and used by OnMouseMove to convert screen pixels to map coordinates.
    ''' </summary>
    Private m_pDisplayTrans As ESRI.ArcGIS.Display.IDisplayTransformation
    Private m_pScreenDisplay As ESRI.ArcGIS.Display.IScreenDisplay
    Private m_iMouseX As Integer
    Private m_iMouseY As Integer
    Private m_bFlag As Boolean
    ''' <summary>
    ''' Nothing while no sketch is in progress. It is created on the first mouse down, then stopped
    ''' and cleared in ReshapeSketchedPolyline.
    ''' </summary>
    Private m_pLineFeedback As ESRI.ArcGIS.Display.INewLineFeedback
    Private m_pStartPoint As ESRI.ArcGIS.Geometry.IPoint
    Private m_pStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar
    Private m_pSketchEnvelope As ESRI.ArcGIS.Geometry.IEnvelope
    ''' <summary>
    ''' Number of vertices given to the feedback. The reshape refuses sketches with fewer than two.
    ''' </summary>
    Private m_lPointCount As Long
    ''' <summary>
    ''' The editor viewed as its snap environment, used to snap each cursor point.
    ''' </summary>
    Private m_pSnapEnv As ESRI.ArcGIS.Editor.ISnapEnvironment
    ''' <summary>
    ''' Last snapped cursor position in map coordinates. OnMouseDown takes its vertex from here, not
    ''' from its own X and Y.
    ''' </summary>
    Private m_pCurrentPoint As ESRI.ArcGIS.Geometry.IPoint
    ''' <summary>
    ''' InvertAgent draws by inverting, so a second call at the same point erases the agent. This
    ''' flag ensures an erase is only done when an agent is actually on screen.
    ''' </summary>
    Private m_bAgentShown As Boolean
#End Region

#Region "Constructor(s)"
    ' Konstruktor, Aufbau des Kommandos, um Name, ToolTip, Bitmap und Cursor einzubinden
    Public Sub New()

        ' Caption, tooltip, name and category all come from the resource table by number.
        m_category = ResourceStrings.getString(71)
        m_caption = ResourceStrings.getString(50182)
        m_message = ResourceStrings.getString(50182)
        m_toolTip = ResourceStrings.getString(50215)
        m_name = ResourceStrings.getString(50625)
        m_helpID = 1035
        m_helpFile = MapSession.HelpFilePath
        m_bitmap = ImageResources.polyline_reshape1

        ' If the cursor image cannot be read, the exception is swallowed and m_cursor stays unset.
        Try
            'Cursor für Funktion definieren
            Dim cs As New MemoryStream(ImageResources.CROSS02)
            m_cursor = New System.Windows.Forms.Cursor(cs)

        Catch Z As Exception
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Only an ArcMap application hook initializes the tool; any other non-null hook disables it.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If (TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication) Then
                    ' Instanzvariablen zuweisen, um von anderen Methoden darauf zugreifen zu können
                    MapSession.MxApplication = CType(hook, ESRI.ArcGIS.ArcMapUI.IMxApplication)

                    m_pEditor = EditorAccess.getEditor()
                    m_pEditorEvents = m_pEditor
                    ' m_bEnabled is still False here, so the tool starts disabled until editing
                    ' starts or the current layer changes.
                    MyBase.m_enabled = m_bEnabled
                    ' Gives Refresh and OnMouseDown a non-null point to work with before the first
                    ' mouse move.
                    m_pCurrentPoint = New ESRI.ArcGIS.Geometry.Point
                    ' With Option Strict Off this cast is checked at run time. If the editor does
                    ' not provide ISnapEnvironment, the exception lands in the catch below.
                    m_pSnapEnv = m_pEditor
                Else
                    MyBase.m_enabled = False
                End If

            End If
        Catch ex As Exception
            MsgBox(Err.Description, , m_category)
        End Try
    End Sub

    ''' <summary>
    ''' Returns m_bEnabled rather than the base m_enabled, so the value tracks editor events without
    ''' OnCreate running again.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bEnabled
        End Get
    End Property

    Private Sub UpdateEnabledState() Handles m_pEditorEvents.OnStartEditing
        Try
            ' Recomputed whenever editing starts. On any error the tool is disabled and the error
            ' number, description and source are shown.
            m_bEnabled = GeoHelper.IsToolEnabled(ResourceStrings.getString(3078))
        Catch ex As Exception
            m_bEnabled = False
            Dim i As MsgBoxResult

            i = MsgBox(ResourceStrings.getString(339) & CStr(Err.Number) & ResourceStrings.getString(352) & Err.Description & ResourceStrings.getString(357) & Err.Source & ResourceStrings.getString(4546), MsgBoxStyle.OkOnly, Nothing)

        End Try
    End Sub

    ''' <summary>
    ''' Same check when the current edit layer changes, but an error here leaves the previous
    ''' enabled state in place.
    ''' </summary>
    Private Sub RefreshEnabledState() Handles m_pEditorEvents.OnCurrentLayerChanged
        Try
            m_bEnabled = GeoHelper.IsToolEnabled(ResourceStrings.getString(3078))
        Catch ex As Exception
            Dim i As MsgBoxResult

            i = MsgBox(ResourceStrings.getString(339) & CStr(Err.Number) & ResourceStrings.getString(352) & Err.Description & ResourceStrings.getString(357) & Err.Source & ResourceStrings.getString(4629), MsgBoxStyle.OkOnly, Nothing)

        End Try
    End Sub

    Private Sub ActiveViewAfterDraw(ByVal pDisplay As ESRI.ArcGIS.Display.IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            ' Runs after each draw phase of the focus map. Switching the state after the refresh
            ' keeps the refresh it triggers from refreshing again.
            If m_sRefreshState = ResourceStrings.getString(94) Then
                m_pActiveView.Refresh()
                m_sRefreshState = ResourceStrings.getString(101)
            End If
        Catch ex As Exception
            MsgBox(ResourceStrings.getString(339) & CStr(Err.Number) & ResourceStrings.getString(352) & Err.Description & ResourceStrings.getString(357) & Err.Source & ResourceStrings.getString(4698), MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Caches the view objects the mouse handlers rely on, so the tool has to be clicked before
    ''' sketching.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pApp As ESRI.ArcGIS.Framework.IApplication = CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.IApplication)
        Dim pDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = CType(pApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)

        Try
            m_pActiveView = pDoc.FocusMap
            m_pDisplayTrans = m_pActiveView.ScreenDisplay.DisplayTransformation
            m_pActiveViewEvents = pDoc.FocusMap
            m_pScreenDisplay = m_pActiveView.ScreenDisplay
            m_pStatusBar = pApp.StatusBar
            'Initialisieren der Geometry
            m_lPointCount = 0
            m_bAgentShown = False

        Catch
        Finally
            ' Only the local document reference is released; the objects taken from it stay cached
            ' in the fields.
            MapHelpers.ETReleaseObject(pDoc)
        End Try
    End Sub

    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        Return True
    End Function

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    ''' <summary>
    ''' The vertex is the last snapped point from OnMouseMove. For example, three clicks give a
    ''' feedback started at the first point plus two added points, leaving m_lPointCount at 3.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = Nothing
        Dim pMap As ESRI.ArcGIS.Carto.IMap = Nothing

        Try
            'Generiert die Punktkoordinaten
            Dim pPoint As ESRI.ArcGIS.Geometry.IPoint = m_pCurrentPoint
            If m_pLineFeedback Is Nothing Then
                m_pLineFeedback = New ESRI.ArcGIS.Display.NewLineFeedback
                m_pLineFeedback.Display = m_pScreenDisplay
                m_pLineFeedback.Start(pPoint)
                ' Start point and envelope both come from the first vertex only.
                m_pStartPoint = pPoint
                'Envelope integrieren für das Löschen der grafischen Ausgabe
                m_pSketchEnvelope = pPoint.Envelope
                'InIt für die Zählung der Punkte
                m_lPointCount = 1
            Else
                m_pLineFeedback.AddPoint(pPoint)

                m_lPointCount += 1
            End If

        Catch ex As Exception
            Dim i As MsgBoxResult

            i = MsgBox(ResourceStrings.getString(339) & CStr(Err.Number) & ResourceStrings.getString(352) & Err.Description & ResourceStrings.getString(357) & Err.Source & ResourceStrings.getString(1275), MsgBoxStyle.OkOnly, Nothing)

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' The old agent is erased at its old point before m_pCurrentPoint is replaced. If the order
    ''' were reversed, the erase would hit the new position and the old agent would stay on screen.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        ' Set X and Y coordinates in application first time
        Dim pPoint As ESRI.ArcGIS.Geometry.IPoint

        Try
            m_iMouseX = X
            m_iMouseY = Y

            If m_bAgentShown = True Then
                m_pEditor.InvertAgent(m_pCurrentPoint, Nothing)
            End If

            m_bAgentShown = True

            'liefert die mapCoordinates für das Display
            m_pCurrentPoint = m_pDisplayTrans.ToMapPoint(X, Y)
            ' SnapPoint moves the point in place onto a snap target when one lies within the snap
            ' tolerance; otherwise the point is unchanged.
            m_pSnapEnv.SnapPoint(m_pCurrentPoint)
            m_pEditor.InvertAgent(m_pCurrentPoint, Nothing)

            'X und Y für das NewLineFeedback
            If Not m_pLineFeedback Is Nothing Then

                pPoint = m_pCurrentPoint
                ' Drags the open last segment of the rubber band to the snapped cursor.
                m_pLineFeedback.MoveTo(pPoint)

            End If

        Catch ex As Exception
            Dim i As MsgBoxResult

            i = MsgBox(ResourceStrings.getString(339) & CStr(Err.Number) & ResourceStrings.getString(352) & Err.Description & ResourceStrings.getString(357) & Err.Source & ResourceStrings.getString(443), MsgBoxStyle.OkOnly, Nothing)

        End Try

    End Sub

    ''' <summary>
    ''' Vertices are added only on mouse down, so mouse up needs no handling.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

    ''' <summary>
    ''' Called when the window repaints. It redraws the snap agent and the sketch into the given
    ''' device context, then re-reads the active view and screen display from the current focus map.
    ''' </summary>
    Public Overrides Sub Refresh(ByVal hDC As Integer)
        Dim pApp As ESRI.ArcGIS.Framework.IApplication = CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.IApplication)
        Dim pDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = CType(pApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)

        Try
            m_pEditor.InvertAgent(m_pCurrentPoint, hDC)

            If Not m_pLineFeedback Is Nothing Then
                m_pLineFeedback.Refresh(hDC)
            End If

            m_pActiveView = pDoc.FocusMap
            m_pScreenDisplay = m_pActiveView.ScreenDisplay

        Catch ez As Exception

        Finally
            MapHelpers.ETReleaseObject(pDoc)
        End Try

    End Sub

#Region "DoubleClick"
    ''' <summary>
    ''' A double click finishes the sketch and applies it.
    ''' </summary>
    Public Overrides Sub OnDblClick()
        ReshapeSketchedPolyline()
    End Sub

    ''' <summary>
    ''' Stops the sketch and projects it into the layer's spatial reference. It then picks exactly
    ''' one feature it touches and reshapes that feature in a single undoable edit operation.
    ''' </summary>
    Private Sub ReshapeSketchedPolyline()
        Dim bReshaped As Boolean
        Dim dTolerance As Double
        Dim dSearchTolerance As Double
        Dim iPrecision As Integer
        Dim iFeatureCount As Integer

        Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pEditLayers As ESRI.ArcGIS.Editor.IEditLayers
        Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pSketch As ESRI.ArcGIS.Geometry.IGeometry
        Dim pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = Nothing
        Dim pMap As ESRI.ArcGIS.Carto.IMap = Nothing
        pFeatureCursor = Nothing
        pFeature = Nothing

        Dim pPolycurve As ESRI.ArcGIS.Geometry.IPolycurve2
        Dim pInvalidArea As ESRI.ArcGIS.Geodatabase.IInvalidArea
        Dim str As Boolean
        Dim pE As ESRI.ArcGIS.Framework.IApplication
        Dim pEditor As ESRI.ArcGIS.Editor.IEditor
        Dim bOpStarted As Boolean = False
        Dim iNumToReshape As Integer

        Try
            ' Creates the shared runner on first use; later calls reuse it.
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            pEditor = EditorAccess.getEditor()
            ' When this check fails, the method returns before the sketch is stopped; the Finally
            ' block still clears the feedback.
            str = MapHelpers.isExtends(pEditor)
            If Not str Then Return
            pE = MapSession.MxApplication
            pDoc = CType(pE.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            pMap = pDoc.FocusMap
            pEditLayers = pEditor
            pFeatureLayer = pEditLayers.CurrentLayer
            pFeatureClass = pFeatureLayer.FeatureClass

            ' Uses a tolerance from the feature class when the map coordinate system check passes,
            ' and otherwise the fixed value 1e-15.
            If MapHelpers.CheckMapCoordinateSystem() Then
                dTolerance = MapHelpers.CalcTolerance(pFeatureClass)
            Else
                dTolerance = 0.000000000000001
            End If

            iPrecision = MapHelpers.CalcPrecision(dTolerance)
            dSearchTolerance = pDoc.SearchTolerance

            ' Create a new invalid area object to facilitate partial screen refreshes.
            ' This new object will contain a collection of areas which cannot be used 
            ' for additional sketches once drawing is complete.
            pInvalidArea = New InvalidArea
            ' Screen areas collected by the reshape are redrawn through the editor's display once
            ' the edit is done.
            pInvalidArea.Display = pEditor.Display

            pGeoDataset = pFeatureLayer
            pSpatialRef = pGeoDataset.SpatialReference

            'Get the completed sketch
            pSketch = m_pLineFeedback.Stop

            ' A sketch of one vertex, or none, is rejected. Exit paths inside Try still run
            ' Finally, so the next click starts afresh.
            If pSketch Is Nothing Then Return
            If m_lPointCount < 2 Then Return

            pPolycurve = pSketch
            'make sure the geometry is in the correct spatial reference
            pPolycurve.SpatialReference = pMap.SpatialReference
            ' The sketch is in map coordinates. It is tagged with the map's reference first, so
            ' that Project knows the source system when converting to the layer's.
            pPolycurve.Project(pSpatialRef)

            'Get the features to be reshaped
            iFeatureCount = GeoHelper.CountFeatures(pPolycurve, pFeatureClass, pSpatialRef, ResourceStrings.getString(266))
            ' Nothing is edited when the sketch touches no feature.
            If iFeatureCount = 0 Then Return
            pFeatureCursor = GeoHelper.GetFeatureCursor(pPolycurve, pFeatureClass, pSpatialRef, ResourceStrings.getString(266), ResourceStrings.getString(287))

            ' With one candidate it is used directly. Otherwise the count of reshapable candidates
            ' decides: for example, three touched features with one reshapable proceed, while two
            ' reshapable ones show a message.
            If iFeatureCount = 1 Then
                pFeature = pFeatureCursor.NextFeature
            Else
                iNumToReshape = ReshapeOperations.ET_GetNumFeaturesToReshape(pFeatureCursor, pPolycurve)
                ' Get the features which can be reshaped 

                'einzelnes Feature zur Bearbeitung heraussuchen
                If iNumToReshape = 1 Then
                    ' A fresh cursor is requested so that ET_GetReshFeature starts from the first
                    ' candidate, not from a cursor the count may already have advanced.
                    pFeatureCursor = GeoHelper.GetFeatureCursor(pPolycurve, pFeatureClass, pSpatialRef, ResourceStrings.getString(266), ResourceStrings.getString(287))
                    pFeature = ReshapeOperations.ET_GetReshFeature(pFeatureCursor, pPolycurve)

                Else
                    MsgBox(ResourceStrings.getString(49993), MsgBoxStyle.OkOnly, Nothing)
                    Exit Sub
                End If
            End If

            ' If no feature was found, no edit operation is opened.
            If Not pFeature Is Nothing Then
                ' bOpStarted tells the catch block whether an operation is open and must be
                ' aborted.
                pEditor.StartOperation()
                bOpStarted = True
                'next line does the reshape operation
                bReshaped = ReshapeOperations.ET_ReshapePolyline(pFeatureClass, pFeatureCursor, pFeature, pPolycurve, pInvalidArea)
                ' The flag is reset right after the operation is stopped, so a failure in the
                ' table refresh does not try to abort an operation that is already closed.
                pEditor.StopOperation(ResourceStrings.getString(50066))
                bOpStarted = False
                TableRefresher.ET_RefreshTable(pFeatureLayer)
                'clean up the sketch and selection
                pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)
            End If


        Catch Z As Exception
            ' Aborting rolls back any partial reshape so the undo stack stays consistent.
            If bOpStarted Then pEditor.AbortOperation()
            Dim i As MsgBoxResult

            i = MsgBox(ResourceStrings.getString(339) & CStr(Err.Number) & ResourceStrings.getString(352) & Err.Description & ResourceStrings.getString(357) & Err.Source & ResourceStrings.getString(50105), MsgBoxStyle.OkOnly, Nothing)

        Finally
            ' Runs on every exit, including the early returns.
            MapHelpers.ETReleaseObject(pDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pFeatureCursor)

            pEditLayers = Nothing
            pFeatureLayer = Nothing
            pGeoDataset = Nothing
            pSpatialRef = Nothing
            pFeatureClass = Nothing
            ' Clearing the feedback makes the next OnMouseDown begin a new sketch instead of
            ' extending the finished one.
            m_pLineFeedback = Nothing
            pFeature = Nothing

        End Try

    End Sub
#End Region

End Class
End Namespace
