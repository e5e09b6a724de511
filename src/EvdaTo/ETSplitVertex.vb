' An ArcMap editing tool that splits the single feature under a mouse click, in the editor's
' current layer, at the clicked point. It does this inside one edit operation that can be undone.
' OnCreate binds the editor and its start/stop events, which keep m_toolEnabled (what Enabled
' reports) current through GeoHelper.IsToolEnabled. OnClick caches the focus map's view, display
' transformation and draw events. OnMouseMove records the cursor position for OnKeyUp. OnMouseDown
' does the split, so OnCreate must have run with an ArcMap hook first, and OnKeyUp depends on
' OnClick having cached the display transformation.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.ArcGIS.SystemUI

Imports System.Windows.Forms
Imports System.Drawing
Imports System.Math
Imports ESRI.ArcGIS.Display
Imports System.Convert
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Imports ESRI.ArcGIS.Editor

Imports Support

Namespace EvdaTo
<ComClass(ETSplitVertex.ClassId, ETSplitVertex.InterfaceId, ETSplitVertex.EventsId), _
 ProgId("RenveTia10.ETSplitVertex")> _
Public NotInheritable Class ETSplitVertex
    Inherits BaseTool

    ''' <summary>
    ''' These three GUIDs are the COM identities ArcMap registers and loads the tool by, so changing
    ''' any of them creates a different COM registration.
    ''' </summary>
    Public Const ClassId As String = "ebd4a48f-4056-46e1-88b8-07f946c77937"
    Public Const InterfaceId As String = "b4b4653a-54c3-4f50-93a3-9d88a379793a"
    Public Const EventsId As String = "6d50daf3-f9db-42f8-a57a-bdf3a919c4dc"

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The registry key is a resource format string with the type's GUID inserted, and
        ' unregistration builds the same key so both sides stay paired.
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' This is assigned only in OnCreate with an IMxApplication hook, and OnMouseDown uses it for
    ''' layers, display and edit operations.
    ''' </summary>
    Dim m_editor As IEditor

    ''' <summary>
    ''' Assigning this WithEvents field in OnCreate attaches the OnStartEditing and OnStopEditing
    ''' handlers below.
    ''' </summary>
    Dim WithEvents m_pEditorEvents As Editor

    ''' <summary>
    ''' This is set in OnClick to the focus map, which connects ActiveViewAfterDraw to that map's
    ''' AfterDraw event.
    ''' </summary>
    Dim WithEvents m_pActiveViewEvents As Map

    Private m_toolEnabled As Boolean
    ''' <summary>
    ''' When this equals resource string 94, the next AfterDraw refreshes the view once and then
    ''' switches it to resource string 101.
    ''' </summary>
    Private m_drawState As String
    Private m_activeView As IActiveView
    Private m_displayTransformation As IDisplayTransformation
    Private m_screenDisplay As IScreenDisplay
    ''' <summary>
    ''' This holds the last cursor position in screen pixels, written by OnMouseMove and read by
    ''' OnKeyUp, because key events carry no coordinates.
    ''' </summary>
    Private m_mouseX As Integer
    Private m_mouseY As Integer
    Private m_isActive As Boolean

    Public Sub New()
        MyBase.New()

        m_category = ResourceStrings.GetString(71) 'set the category

        'get the resource strings
        m_caption = ResourceStrings.GetString(56581)
        m_message = ResourceStrings.GetString(56628)
        m_toolTip = ResourceStrings.GetString(56677)
        m_name = ResourceStrings.GetString(57071)
        m_helpID = CInt(1009)
        m_helpFile = MapSession.HelpFilePath

        Me.m_bitmap = ImageResources.split_vertex

        ' If the cursor image cannot be loaded, the exception is swallowed and m_cursor is left
        ' unassigned.
        Try

            Dim iconStream As New System.IO.MemoryStream(ImageResources.sel_new1)
            m_cursor = New System.Windows.Forms.Cursor(iconStream)

        Catch ex As Exception

        End Try

    End Sub

#Region "Overridden Class Methods"
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            ' OK, now we make the references
            '-------------------------------------------------------

            If Not hook Is Nothing Then

                ' The session application and editor are bound only when the host is ArcMap, and
                ' any other host leaves the tool disabled.
                If TypeOf hook Is IMxApplication Then

                    MapSession.MxApplication = CType(hook, IMxApplication)

                    'Get the Editor Object
                    m_editor = EditorAccess.GetEditor()
                    m_pEditorEvents = m_editor

                    ' The tool is evaluated only if editing is already in progress, so otherwise
                    ' m_toolEnabled keeps its default False until OnStartEditing fires.
                    If m_editor.EditState = esriEditState.esriStateEditing Then
                        m_toolEnabled = GeoHelper.IsToolEnabled(ResourceStrings.GetString(3078))
                    End If
                    m_enabled = m_toolEnabled

                Else
                    m_enabled = False

                End If


            Else
                Exit Sub

            End If
            '-------------------
        Catch ex As Exception

            Dim msa As MsgBoxResult

            msa = MsgBox(Err.Description, vbOKOnly, ResourceStrings.GetString(71))

        End Try

    End Sub

    ''' <summary>
    ''' This reports m_toolEnabled, not m_enabled, so it follows the creation check and each
    ''' start/stop editing event.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_toolEnabled
        End Get
    End Property

    ''' <summary>
    ''' Enablement is re-evaluated when editing starts, and any failure forces the tool off before
    ''' the error is shown.
    ''' </summary>
    Private Sub UpdateEnabledState() Handles m_pEditorEvents.OnStartEditing

        Try
            m_toolEnabled = GeoHelper.IsToolEnabled(ResourceStrings.GetString(3078))
        Catch ex As Exception
            m_toolEnabled = False
            Dim msa As MsgBoxResult
            msa = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546), vbOKOnly, Nothing)

        End Try

    End Sub

    ''' <summary>
    ''' This runs the same check when editing stops, but on failure it leaves the previous value in
    ''' place.
    ''' </summary>
    Private Sub CheckEnabledState() Handles m_pEditorEvents.OnStopEditing

        Try
            m_toolEnabled = GeoHelper.IsToolEnabled(ResourceStrings.GetString(3078))
        Catch ex As Exception

            Dim msa As MsgBoxResult
            msa = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629), vbOKOnly, Nothing)

        End Try

    End Sub

    Private Sub ActiveViewAfterDraw(ByVal display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            ' This gives a single refresh after a draw, and the state change prevents the
            ' refresh's own AfterDraw from looping.
            If m_drawState = ResourceStrings.GetString(94) Then
                m_activeView.Refresh()
                m_drawState = ResourceStrings.GetString(101)
            End If
        Catch ex As Exception
            Dim msa As String() = New String() {ResourceStrings.GetString(339), CStr(Err.Number), ResourceStrings.GetString(352), Err.Description, ResourceStrings.GetString(357), Err.Source, ResourceStrings.GetString(4698)}
            Dim msb As MsgBoxResult = MsgBox(String.Concat(msa), vbOKOnly, Nothing)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' The view state is cached here because OnKeyUp dereferences m_displayTransformation and would
    ''' fail if no click had happened first.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim App As IApplication = CType(MapSession.MxApplication, IApplication)
        Dim m_app As IMxDocument = CType(App.Document, IMxDocument)
        m_activeView = CType(m_app.FocusMap, IActiveView)
        m_displayTransformation = m_activeView.ScreenDisplay.DisplayTransformation
        ' Reassigning the WithEvents field moves the AfterDraw subscription to the current focus
        ' map.
        m_pActiveViewEvents = CType(m_app.FocusMap, Map)
        m_screenDisplay = m_activeView.ScreenDisplay


    End Sub

    ''' <summary>
    ''' Returning True tells the framework the tool handled the right-click, which suppresses the
    ''' default context menu.
    ''' </summary>
    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        Return True

    End Function

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

        Dim inputForm As New NumericInputForm
        Dim pPoint As IPoint
        Dim pEnv As IEnvelope

        Try

            ' The envelope is built around the last recorded mouse position, and with asRatio True
            ' its width and height are scaled by 1.1 about its centre.
            pPoint = m_displayTransformation.ToMapPoint(m_mouseX, m_mouseY)
            pEnv = pPoint.Envelope
            pEnv.Expand(1.1, 1.1, True)
            ' Only the S key is acted on, and its measurement is held in a local.
            Select Case keyCode
                Case Keys.S
                    Dim lol As Double
                    lol = MapHelpers.MeasureEnvelope(pEnv)
            End Select

        Catch ex As Exception

            Dim msa As MsgBoxResult
            msa = MsgBox(Err.Description + ResourceStrings.GetString(106), vbOKOnly, Nothing)

        End Try

    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim pMxDocument As IMxDocument = Nothing
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pMap As IMap = Nothing
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pEditor As IEditor
        Dim bOpStarted As Boolean = False
        Dim pActiveView As IActiveView
        Dim pMapEnv As IEnvelope
        Dim pRubberBand As IRubberBand
        Dim pEditLayers As IEditLayers
        Dim pFeatureLayer As IFeatureLayer
        Dim pSpatialReference As ISpatialReference
        Dim pInvalidArea As IInvalidArea
        Dim p_MouseCursor As IMouseCursor
        Dim pGeoDataset As IGeoDataset

        Try

            ' The split runner is created lazily once and then shared through MapSession by later
            ' calls.
            If IsNothing(MapSession.GenFunRunner) Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass


            'Get the Editor Object
            pEditor = EditorAccess.GetEditor()
            Dim bSplit As Boolean
            Dim bAddressOver As Boolean


            m_isActive = True

            Dim pApp As IApplication = CType(MapSession.MxApplication, IApplication)
            pMxDocument = CType(pApp.Document, IMxDocument)
            pMap = pMxDocument.FocusMap()
            Dim pWorkSpace As ISpatialReference = pMap.SpatialReference
            pActiveView = CType(pMap, IActiveView)


            pEditLayers = m_editor

            ' A Fuzzy setting of zero or less falls back to the current layer's feature class
            ' tolerance.
            Dim tolerance As Double = SettingsAccessor.Settings.Fuzzy

            If tolerance <= 0 Then

                tolerance = MapHelpers.GetTolerance(pEditLayers.CurrentLayer.FeatureClass)

            End If


            Dim pMapPoint As IPoint = pActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            pMapEnv = pMapPoint.Envelope

            ' With asRatio False, each side moves out by SearchTolerance in map units, so a click
            ' at (100, 50) with tolerance 3 gives an envelope of 97–103 by 47–53.
            pMapEnv.Expand(pMxDocument.SearchTolerance, pMxDocument.SearchTolerance, False)
            pEditLayers = m_editor
            pFeatureLayer = pEditLayers.CurrentLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            pGeoDataset = pFeatureClass
            pSpatialReference = pGeoDataset.SpatialReference
            ' The envelope is tagged with the map's spatial reference so the later Project knows
            ' its source coordinates, and pWorkSpace holds that map reference.
            pMapEnv.SpatialReference = pWorkSpace
            ' The tolerance is converted between the layer and map references at the click point
            ' while pMapPoint is still in map coordinates, before it is projected.
            tolerance = MapHelpers.ConvertTolerance(pMapPoint, tolerance, pSpatialReference, pWorkSpace)
            pMapEnv.Project(pSpatialReference)
            ' Using the same envelope and resource filter as the later search makes the count
            ' describe exactly what the cursor will return.
            Dim iret As Integer = GeoHelper.CountFeatures(pMapEnv, pFeatureClass, pSpatialReference, ResourceStrings.GetString(266))
            ' Zero or several candidates only beep and return, before any edit operation is
            ' opened.
            If iret <> 1 Then
                Beep()
                Exit Sub
            End If
            ' The click point is moved into the layer's spatial reference so it matches the
            ' geometry being split.
            pMapPoint.SpatialReference = pWorkSpace
            pMapPoint.Project(pSpatialReference)

            ' The invalid area collects the regions the split changes, and they are redrawn
            ' through every screen cache afterwards.
            pInvalidArea = New InvalidArea
            pInvalidArea.Display = m_editor.Display

            bAddressOver = SettingsAccessor.Settings.AddressOver
            ' bOpStarted lets the Catch block abort only while an operation is actually open.
            m_editor.StartOperation()
            bOpStarted = True
            pFeatureCursor = GeoHelper.SearchFeatures(pMapEnv, pFeatureClass, pSpatialReference, ResourceStrings.GetString(266), ResourceStrings.GetString(287))

            p_MouseCursor = New MouseCursor

            p_MouseCursor.SetCursor(2)

            ' The runner receives the layer, the one-feature cursor, the projected point, both
            ' spatial references, the converted tolerance and the address-overwrite setting, and
            ' performs the split itself.
            bSplit = MapSession.GenFunRunner.ET_SplitInPoint2(pFeatureLayer, pFeatureCursor, pMapPoint, pInvalidArea, ResourceStrings.GetString(56515), tolerance, pSpatialReference, pWorkSpace, Nothing, CType(MapSession.MxApplication, AppRef), bAddressOver, 0)
            pInvalidArea.Invalidate(CInt(esriScreenCache.esriAllScreenCaches))
            ' Stopping the operation commits the split as one named, undoable step, and the flag
            ' is cleared so that a failure in the table refresh does not abort a closed operation.
            m_editor.StopOperation(ResourceStrings.GetString(56528))
            bOpStarted = False
            TableRefresher.ET_RefreshTable(pFeatureLayer)



        Catch ex As Exception
            ' Aborting rolls back any partial edits the split made before the exception.
            If bOpStarted Then m_editor.AbortOperation()
            Dim msa As MsgBoxResult
            msa = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4765), vbOKOnly, Nothing)


        Finally

            ' COM references for the document, map and cursor are released explicitly in Finally,
            ' on both success and failure.
            MapHelpers.ETReleaseObject(pMxDocument)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pFeatureCursor)


            ' These assignments only drop managed references, and none of these objects is
            ' released explicitly.
            pEditor = Nothing
            pActiveView = Nothing
            pMapEnv = Nothing
            pRubberBand = Nothing
            pEditLayers = Nothing
            pFeatureLayer = Nothing
            pFeatureClass = Nothing
            pSpatialReference = Nothing
            pInvalidArea = Nothing
            p_MouseCursor = Nothing
            pGeoDataset = Nothing



        End Try

    End Sub


    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)


        Try

            ' Only the position is stored here, and the tool does no drawing during mouse moves.
            m_mouseX = X
            m_mouseY = Y

        Catch ex As Exception

            Dim msa As MsgBoxResult

            msa = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4808), vbOKOnly, Nothing)

        End Try

    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)


    End Sub
End Class
End Namespace
