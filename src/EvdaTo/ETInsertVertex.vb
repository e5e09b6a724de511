' Implements an ArcMap editing tool that inserts a vertex into the current edit layer's feature at
' a mouse click. OnCreate connects to the editor and sets the cached enabled flag through an
' integrity check, and the editor event handlers keep that flag up to date during the session.
' OnClick caches the focus map's view, display transformation and draw events; OnKeyUp depends on
' these, so it needs OnClick to have run first. OnMouseMove records the cursor position that
' OnKeyUp reads. OnMouseDown finds the feature under the click and calls the shared runner's
' ET_InsertVertexRun once or twice inside a single edit operation, then redraws and refreshes the
' layer's table.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Display
Imports Microsoft
Imports GenFunRuntime
Imports Support

Namespace EvdaTo
''' <summary>
''' The three GUID constants give the class its COM identity, and the ProgId is the name it is
''' registered under.
''' </summary>
<ComClass(ETInsertVertex.ClassId, ETInsertVertex.InterfaceId, ETInsertVertex.EventsId), ProgId("RenveTia10.ETInsertVertex")> _
Public NotInheritable Class ETInsertVertex
    Inherits BaseTool

    ''' <summary>
    ''' These values must stay fixed, because changing a GUID makes COM treat the tool as a
    ''' different class.
    ''' </summary>
    Public Const ClassId As String = "38a45c62-0403-47bd-bcbd-e2072bc179d7"
    Public Const InterfaceId As String = "45ac7377-be55-4afd-8dd5-55936f2d072d"
    Public Const EventsId As String = "b79f5a17-4d0d-412e-90a5-98cc17caec61"

    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.
    Private m_pEditor As IEditor
    ''' <summary>
    ''' Assigning the editor to this WithEvents field in OnCreate is what connects the
    ''' OnStartEditing, OnCurrentLayerChanged and OnStopEditing handlers below.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' Set to the focus map in OnClick, which starts AfterDraw notifications to ET_OnDrawPhase.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map
    Private m_enabled As Boolean
    ''' <summary>
    ''' Compared with resource string 94 on each AfterDraw; a match triggers one refresh, and the
    ''' field is then set to resource string 101 so the refresh does not repeat.
    ''' </summary>
    Private m_refreshState As String
    Private m_activeview As IActiveView
    Private m_pDisplayTransformation As IDisplayTransformation
    Private m_pScreenDisplay As IScreenDisplay

    ''' <summary>
    ''' Last cursor position in screen pixels, stored by OnMouseMove so that OnKeyUp, which receives
    ''' no coordinates, can find the map location.
    ''' </summary>
    Private m_X As Integer
    Private m_Y As Integer
    Private m_cb As Boolean

    ''' <summary>
    ''' Loads the caption, tooltip and other UI texts from resources. If building the cursor from
    ''' the embedded image fails, the error is swallowed and m_cursor stays unset, so the tool can
    ''' still be created.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_category = ResourceStrings.LoadResString(71)
        m_caption = ResourceStrings.LoadResString(43493)
        m_message = ResourceStrings.LoadResString(43520)
        m_toolTip = ResourceStrings.LoadResString(43549)
        m_name = ResourceStrings.LoadResString(43741)
        m_helpID = 1036
        m_helpFile = MapSession.HelpFilePath
        m_bitmap = ImageResources.insert_Vertex2
        Try
            Dim cm As New System.IO.MemoryStream(ImageResources.sel_new1)
            m_cursor = New System.Windows.Forms.Cursor(cm)
        Catch ex As Exception
        End Try
    End Sub

    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub
    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub
    ''' <summary>
    ''' Formats resource string 1 with the class GUID and passes the result to MxCommands;
    ''' unregistration builds the same string, so both must use the same format.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal o As Type)
        Dim sGUID As String = String.Format(ResourceStrings.LoadResString(1), o.GUID)
        MxCommands.Register(sGUID)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal o As Type)
        Dim sGUID As String = String.Format(ResourceStrings.LoadResString(1), o.GUID)
        MxCommands.Unregister(sGUID)
    End Sub

    ''' <summary>
    ''' The tool is enabled only when the hook is the map application, an edit session is
    ''' running, and the integrity check passes. A non-map hook disables it.
    ''' </summary>
    Public Overloads Overrides Sub OnCreate(ByVal hook As Object)
        ' If the hook is Nothing, MyBase.m_enabled is left unchanged. Any exception is reported in
        ' a message box and does not propagate.
        Try
            If Not hook Is Nothing Then
                If TypeOf (hook) Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                    MapSession.MxApplication = hook
                    m_pEditor = EditorAccess.GetEditor()
                    m_pEditorEvents = m_pEditor
                    ' When no edit session is active at creation time, m_enabled keeps its default
                    ' False, and RefreshEnabled updates it once editing starts.
                    If m_pEditor.EditState = esriEditState.esriStateEditing Then
                        m_enabled = GeoHelper.CheckIntegrity(ResourceStrings.LoadResString(3078))
                    End If
                    MyBase.m_enabled = m_enabled
                Else
                    MyBase.m_enabled = False
                End If
            End If
        Catch e As Exception
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.LoadResString(71))
        End Try
    End Sub

    ''' <summary>
    ''' This returns the cached state, which is set by OnCreate, RefreshEnabled, CheckEnabled and
    ''' the edit session handlers rather than recomputed on each query.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_enabled
        End Get
    End Property

    ''' <summary>
    ''' Recomputes the enabled flag when editing starts, using resource string 4537 rather than the
    ''' 3078 used in OnCreate; on any error the tool is disabled before the message is shown.
    ''' </summary>
    Private Sub RefreshEnabled() Handles m_pEditorEvents.OnStartEditing
        Try
            m_enabled = GeoHelper.CheckIntegrity(ResourceStrings.LoadResString(4537))
        Catch e As Exception
            m_enabled = False
            MsgBox((ResourceStrings.LoadResString(339) & Err.Number & ResourceStrings.LoadResString(352) & Err.Description & ResourceStrings.LoadResString(357) & Err.Source & ResourceStrings.LoadResString(4546)), MsgBoxStyle.OkOnly)
        End Try
    End Sub
    ''' <summary>
    ''' Same check on a change of edit layer, but on error the previous enabled value is kept.
    ''' </summary>
    Private Sub CheckEnabled() Handles m_pEditorEvents.OnCurrentLayerChanged
        Try
            m_enabled = GeoHelper.CheckIntegrity(ResourceStrings.LoadResString(4537))
        Catch e As Exception
            Dim m As MsgBoxResult
            m = MsgBox((ResourceStrings.LoadResString(339) & Err.Number & ResourceStrings.LoadResString(352) & Err.Description & ResourceStrings.LoadResString(357) & Err.Source & ResourceStrings.LoadResString(4629)), MsgBoxStyle.OkOnly)
        End Try
    End Sub
    ''' <summary>
    ''' Ending the edit session always disables the tool until editing starts again.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        m_enabled = False
    End Sub
    ''' <summary>
    ''' Runs after each draw of the focus map, once OnClick has subscribed; the state string turns
    ''' it into a one-shot refresh.
    ''' </summary>
    Private Sub ET_OnDrawPhase(ByVal pDisplay As ESRI.ArcGIS.Display.IDisplay, ByVal Phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw

        Try
            If m_refreshState = ResourceStrings.LoadResString(94) Then
                m_activeview.Refresh()
                m_refreshState = ResourceStrings.LoadResString(101)
            End If

        Catch e As Exception
            Dim mErr As MsgBoxResult
            mErr = MsgBox(ResourceStrings.LoadResString(339) & Err.Number & ResourceStrings.LoadResString(352) & Err.Description & ResourceStrings.LoadResString(357) & Err.Source & ResourceStrings.LoadResString(4698), MsgBoxStyle.OkOnly)
        End Try
    End Sub

    ''' <summary>
    ''' Caches view objects for later handlers; m_pDisplayTransformation is Nothing until this runs,
    ''' so OnKeyUp fails and reports an error before the first click.
    ''' </summary>
    Public Overloads Overrides Sub OnClick()
        Dim mxApplication As IApplication
        Dim mxDocument As IMxDocument
        mxApplication = MapSession.MxApplication
        mxDocument = mxApplication.Document
        m_activeview = CType(mxDocument.FocusMap, IActiveView)
        m_pDisplayTransformation = m_activeview.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = CType(mxDocument.FocusMap, Map)
        m_pScreenDisplay = m_activeview.ScreenDisplay

    End Sub

    ''' <summary>
    ''' Returning True reports the right-click as handled, so no context menu is shown while the
    ''' tool is active.
    ''' </summary>
    Public Overloads Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Only the S key does anything beyond building the envelope; any failure, such as an uncached
    ''' display transformation, is shown in a message box.
    ''' </summary>
    Public Overloads Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim frmInput As New NumericInputForm()
        Try
            Dim Env As IEnvelope
            Dim m_Point As IPoint
            m_Point = m_pDisplayTransformation.ToMapPoint(m_X, m_Y)
            Env = m_Point.Envelope
            ' With asRatio True, the envelope around the last mouse point is scaled by 1.1 about
            ' its centre instead of being grown by map units.
            Env.Expand(1.1, 1.1, True)
            Dim m_XY As Double
            If keyCode = System.Windows.Forms.Keys.S Then
                m_XY = MapHelpers.Snapping(Env)
            End If

        Catch e As Exception
            Dim m As MsgBoxResult
            m = MsgBox(Err.Description & ResourceStrings.LoadResString(106), MsgBoxStyle.OkOnly)
        End Try
    End Sub

    Public Overloads Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    ''' <summary>
    ''' Finds features near the click in the current edit layer and inserts a vertex through the
    ''' shared runner; every path that starts an edit operation either stops it or aborts it.
    ''' </summary>
    Public Overloads Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim mRes As Boolean
        Dim m_fuzzy As Double
        Dim featureCount As Integer
        Dim pActiveView As IActiveView
        Dim pClsEditor As IEditLayers
        Dim pEditor As IEditor
        Dim pGeometry As IEnvelope
        Dim pFeatureClass As IFeatureClass
        Dim pFeatureCursor As IFeatureCursor
        Dim pFeatureLayer As IFeatureLayer
        Dim pGeoDataset As IGeoDataset
        Dim pSpatialReference As ISpatialReference
        Dim Fmap As IMap
        Dim pMouseCursor As IMouseCursor
        Dim mxdoc As IMxDocument = Nothing
        Fmap = Nothing
        pFeatureClass = Nothing
        pFeatureCursor = Nothing
        Dim pInvArea As ESRI.ArcGIS.Geodatabase.IInvalidArea
        Dim pRubberBand As IRubberBand
        Dim m_bSearch As Boolean
        Dim m_dSearchTol As Double
        Dim m_pAppG As IApplication
        Dim pFeature As IFeature
        Dim pInputPoint As IPoint
        Dim sRef As ISpatialReference
        Dim pMapPoint As IPoint
        Dim pPolyline As IPolyline
        Dim pPolygon As IPolygon
        Dim pProximityOperator As IProximityOperator
        Dim pTopoOperator As ITopologicalOperator2
        Dim pAppRef As AppRef
        Dim mOpStarted As Boolean = False
        Try
            ' The runner is created lazily and kept on MapSession, so all clicks share one
            ' instance.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New TGTEGenFunRunClass
            End If
            pEditor = EditorAccess.GetEditor()
            m_cb = True
            m_pAppG = MapSession.MxApplication
            mxdoc = m_pAppG.Document
            Fmap = mxdoc.FocusMap
            sRef = Fmap.SpatialReference
            m_dSearchTol = mxdoc.SearchTolerance
            pActiveView = Fmap
            pClsEditor = m_pEditor
            ' A Fuzzy setting of zero or less falls back to a screen-resolution value, which
            ' ET_GSR then adjusts for the map-to-layer spatial references.
            m_fuzzy = SettingsAccessor.Settings.Fuzzy
            If m_fuzzy <= 0 Then m_fuzzy = MapHelpers.ET_GetScreenResolution(pFeatureClass)

            ' The click is converted to map units, and the envelope is grown by the document
            ' search tolerance in absolute units; a tolerance of 2 gives a 4 by 4 square centred
            ' on the click.
            pMapPoint = pActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            pGeometry = pMapPoint.Envelope
            pGeometry.Expand(mxdoc.SearchTolerance, mxdoc.SearchTolerance, False)

            pClsEditor = m_pEditor
            pFeatureLayer = pClsEditor.CurrentLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            pGeoDataset = pFeatureClass
            pSpatialReference = pGeoDataset.SpatialReference
            ' The search square is tagged with the map's reference and projected into the layer's
            ' reference, so the count and cursor queries run in data coordinates.
            pGeometry.SpatialReference = sRef
            m_fuzzy = MapHelpers.ET_GSR(pMapPoint, m_fuzzy, pSpatialReference, sRef)
            pGeometry.Project(pSpatialReference)
            ' featureCount is the number of features in the search square. For polygons, 1 means a single
            ' polygon and 2 means a boundary shared by two polygons.
            featureCount = GeoHelper.CountFeatures(pGeometry, pFeatureClass, pSpatialReference, ResourceStrings.LoadResString(266))

            ' The click point is also projected, so boundary distances and inserted coordinates
            ' are in layer units.
            pMapPoint.SpatialReference = sRef
            pMapPoint.Project(pSpatialReference)

            ' Collects the regions changed by the runner, which are redrawn together after the
            ' edits.
            pInvArea = New ESRI.ArcGIS.Carto.InvalidArea
            pInvArea.Display = m_pEditor.Display

            ' Opens a cursor over the same square used for the count, so its features match the
            ' featureCount cases below.
            pFeatureCursor = GeoHelper.GetFeatureCursor(pGeometry, pFeatureClass, pSpatialReference, ResourceStrings.LoadResString(266), ResourceStrings.LoadResString(287))
            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)
            pFeature = pFeatureCursor.NextFeature
            pInputPoint = Nothing
            ' For polygons, the click must lie within the search tolerance of the first feature's
            ' boundary; otherwise the method exits before any operation starts.
            If pFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then
                If pFeature Is Nothing Then Exit Sub
                pPolygon = pFeature.ShapeCopy
                pTopoOperator = pPolygon
                pPolyline = pTopoOperator.Boundary
                pProximityOperator = pPolyline
                If pProximityOperator.ReturnDistance(pMapPoint) > m_dSearchTol Then Exit Sub
                If featureCount = 1 Then
                    m_bSearch = False
                    m_pEditor.StartOperation()
                    mOpStarted = True
                    Dim mcRun As TGTEGenFunRun = MapSession.GenFunRunner
                    pAppRef = MapSession.MxApplication
                    mRes = mcRun.ET_InsertVertexRun(pFeatureCursor, pFeatureLayer, pFeature, pMapPoint, m_dSearchTol, pInvArea, pInputPoint, m_bSearch, pAppRef)
                ElseIf featureCount = 2 Then
                    m_bSearch = False
                    m_pEditor.StartOperation()
                    mOpStarted = True
                    Dim mcRu As TGTEGenFunRun = MapSession.GenFunRunner
                    pAppRef = MapSession.MxApplication
                    mRes = mcRu.ET_InsertVertexRun(pFeatureCursor, pFeatureLayer, pFeature, pMapPoint, m_dSearchTol, pInvArea, pInputPoint, m_bSearch, pAppRef)

                    ' Takes the second polygon from the same cursor and moves the click point onto
                    ' the vertex inserted in the first, so both polygons get identical
                    ' coordinates. m_bSearch is True for this second call.
                    pFeature = pFeatureCursor.NextFeature
                    m_bSearch = True
                    pMapPoint.PutCoords(pInputPoint.X, pInputPoint.Y)
                    Dim mcR As TGTEGenFunRun = MapSession.GenFunRunner
                    pAppRef = MapSession.MxApplication
                    mRes = mcR.ET_InsertVertexRun(pFeatureCursor, pFeatureLayer, pFeature, pMapPoint, m_dSearchTol, pInvArea, pInputPoint, m_bSearch, pAppRef)

                Else
                    Exit Sub
                End If

            ElseIf pFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline Then
                ' Polylines are edited only when exactly one feature lies in the square. Other
                ' counts, and other shape types, exit without editing.
                If featureCount = 1 Then
                    m_bSearch = False
                    m_pEditor.StartOperation()
                    mOpStarted = True
                    Dim mcRu As TGTEGenFunRun = MapSession.GenFunRunner
                    pAppRef = MapSession.MxApplication
                    mRes = mcRu.ET_InsertVertexRun(pFeatureCursor, pFeatureLayer, pFeature, pMapPoint, m_dSearchTol, pInvArea, pInputPoint, m_bSearch, pAppRef)

                Else
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
            ' Redraws all changed areas, then commits the operation under the resource label.
            ' Clearing mOpStarted means a later failure in the table refresh does not abort an
            ' operation that has already been stopped.
            pInvArea.Invalidate(esriScreenCache.esriAllScreenCaches)
            m_pEditor.StopOperation(ResourceStrings.LoadResString(43460))
            mOpStarted = False
            TableRefresher.ET_RefreshTable(pFeatureLayer)

        Catch e As Exception
            ' Aborts only an operation this call started, so early exits and errors before
            ' StartOperation leave the editor alone.
            If mOpStarted Then m_pEditor.AbortOperation()
            Dim m As MsgBoxResult
            m = MsgBox(ResourceStrings.LoadResString(339) & Err.Number & ResourceStrings.LoadResString(352) & Err.Description & ResourceStrings.LoadResString(357) & Err.Source & ResourceStrings.LoadResString(4765), MsgBoxStyle.OkOnly)
        Finally
            ' The Finally block also runs on each early Exit Sub, so the document, map and feature
            ' cursor are released on every path.
            MapHelpers.ETReleaseObject(CObj(mxdoc))
            MapHelpers.ETReleaseObject(CObj(Fmap))
            MapHelpers.ETReleaseObject(CObj(pFeatureCursor))
            pEditor = Nothing
            pActiveView = Nothing
            pGeometry = Nothing
            pRubberBand = Nothing
            pClsEditor = Nothing
            pFeatureLayer = Nothing
            pFeatureClass = Nothing
            pSpatialReference = Nothing
            pInvArea = Nothing
            pMouseCursor = Nothing
            pGeoDataset = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Only records the position; the map conversion happens later in OnKeyUp.
    ''' </summary>
    Public Overloads Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            m_X = X
            m_Y = Y

        Catch ex As System.Exception
            Dim m As MsgBoxResult
            m = MsgBox(ResourceStrings.LoadResString(339) & Err.Number & ResourceStrings.LoadResString(352) & Err.Description & ResourceStrings.LoadResString(357) & Err.Source & ResourceStrings.LoadResString(4808), MsgBoxStyle.OkOnly)
        End Try
    End Sub
    ''' <summary>
    ''' Left empty because all editing is done in OnMouseDown.
    ''' </summary>
    Public Overloads Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub


End Class
End Namespace
