' ArcMap tool that selects features in one layer by dragging a rubber-band box over the map. The
' target layer comes from a persisted setting, Selection_Layer; the value
' ResourceStrings.MsgIn(51880) in that setting means "use the editor's current layer". Pressing S
' or D while the tool is active changes the setting. OnMouseMove records the cursor position, and
' OnKeyUp uses that position to place the prompt dialog opened by S. OnMouseDown does the
' selection: it resolves the layer, tracks the box, builds a spatial filter and refreshes the
' view. OnCreate must run first, because it stores the application in MapSession, which the other
' handlers read.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Windows.Forms
Imports Support

Namespace EvdaTo
<ComClass(ETSelectByBox.ClassId, ETSelectByBox.InterfaceId, ETSelectByBox.EventsId), ProgId("RenveTia10.ETSelectByBox")> _
Public NotInheritable Class ETSelectByBox
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool
    ''' <summary>
    ''' These three GUIDs identify the COM class, its interface and its events interface for
    ''' ComClass; changing them makes registrations made with the old values stale.
    ''' </summary>
    Public Const ClassId As String = "f302e165-14e3-4977-9f4f-494fc6a0b7ac"
    Public Const InterfaceId As String = "78b6afaf-6612-4ec0-9cd3-6449f72ee73d"
    Public Const EventsId As String = "5f82eb15-da73-4f4d-a7a3-4b3b51efcafc"

    Private m_pEditor As IEditor
    Private WithEvents m_pEditorEvents As Editor
    Private m_bAppEnabled As Boolean
    ''' <summary>
    ''' m_X and m_Y hold the last mouse position in screen pixels, written by OnMouseMove and read
    ''' by OnKeyUp.
    ''' </summary>
    Private m_X As Integer
    Private m_Y As Integer

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ETSelectByBoxRegister(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ETSelectByBoxUnregister(registerType)
    End Sub

    ''' <summary>
    ''' The registry key is the resource format string filled with the type's GUID;
    ''' ETSelectByBoxUnregister builds it the same way, so both calls address the same key.
    ''' </summary>
    Private Shared Sub ETSelectByBoxRegister(ByVal o As Type)
        Dim objRegKey As String = String.Format(ResourceStrings.MsgIn(1), o.GUID)
        MxCommands.Register(objRegKey)
    End Sub

    Private Shared Sub ETSelectByBoxUnregister(ByVal o As Type)
        Dim objRegKey As String = String.Format(ResourceStrings.MsgIn(1), o.GUID)
        MxCommands.Unregister(objRegKey)
    End Sub

#End Region

#Region "Class Construction"

    Public Sub New()
        MyBase.New()

        Dim destStream As System.IO.MemoryStream

        MyBase.m_category = ResourceStrings.MsgIn(71)
        MyBase.m_caption = ResourceStrings.MsgIn(52219)
        MyBase.m_message = ResourceStrings.MsgIn(52219)
        MyBase.m_toolTip = ResourceStrings.MsgIn(52246)
        MyBase.m_name = ResourceStrings.MsgIn(52347)               ' 영역에서 선택
        MyBase.m_helpID = 1026
        MyBase.m_helpFile = MapSession.HelpFilePath

        MyBase.m_bitmap = ImageResources.select_by_rect

        ' If the embedded cursor bytes cannot be turned into a Cursor, the exception is swallowed
        ' and the tool keeps the base class cursor.
        Try
            destStream = New System.IO.MemoryStream(ImageResources.Select_Rect_ET)
            m_cursor = New System.Windows.Forms.Cursor(destStream)

        Catch ex As Exception

        End Try

    End Sub

#End Region
#Region "Overridden Class Methods"

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then

                ' Only an IMxApplication hook is stored; the key and mouse handlers later read the
                ' application from MapSession rather than from this hook.
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = hook

                    m_pEditor = EditorAccess.GetEditor()
                    ' The editor is assigned to the WithEvents field as well, so editor events
                    ' reach this instance once OnCreate has run.
                    m_pEditorEvents = m_pEditor
                    m_enabled = m_bAppEnabled
                Else
                    m_enabled = False
                End If
            End If
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.MsgIn(71))
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Enabled = True

        End Get
    End Property

    ''' <summary>
    ''' S opens a prompt to choose the selection layer, and D resets the choice to the
    ''' current-edit-layer value; either way the setting is saved to file afterwards.
    ''' </summary>
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim pEnv As IEnvelope = Nothing
        Dim pScrnDis As IScreenDisplay = Nothing
        Dim pClickPoint As IPoint = Nothing
        Try

            Dim ls_layer As String
            Dim pForm As PromptDialog

            ' Only S and D change the setting, but the Save after this If runs on every key
            ' release that reaches this method.
            If keyCode = Keys.S Then
                ls_layer = SettingsAccessor.Settings.Selection_Layer

                pForm = New PromptDialog()

                pScrnDis = MapSession.MxApplication.Display
                ' The last pixel position from OnMouseMove is turned into map coordinates, so the
                ' dialog is anchored where the cursor was, not where a click happened.
                pClickPoint = pScrnDis.DisplayTransformation.ToMapPoint(m_X, m_Y)

                pEnv = pClickPoint.Envelope
                ' The point's envelope is scaled by 1.1 as a ratio around its centre before it is
                ' passed to the dialog.
                pEnv.Expand(1.1, 1.1, True)

                Dim ResponseGet As String = pForm.getModalResult(ResourceStrings.MsgIn(51832), ResourceStrings.MsgIn(51845), ls_layer, pEnv, ResourceStrings.MsgIn(26184), True, True)

                ' A non-empty answer becomes the layer name; an empty answer falls back to the
                ' current-edit-layer value rather than keeping the previous name.
                If Len(ResponseGet) > 0 Then
                    SettingsAccessor.Settings.Selection_Layer = ResponseGet
                Else
                    SettingsAccessor.Settings.Selection_Layer = ResourceStrings.MsgIn(51880)
                End If

            ElseIf keyCode = Keys.D Then
                SettingsAccessor.Settings.Selection_Layer = ResourceStrings.MsgIn(51880)
            End If
            '관련됨 설정 저장

            '파일에     저장한다
            SettingsAccessor.Settings.Save()
            Return

        Catch ex As Exception
            Dim nStatus As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.MsgIn(51921), MsgBoxStyle.OkOnly)
        Finally

            pScrnDis = Nothing
            pClickPoint = Nothing
            pEnv = Nothing

        End Try

    End Sub

    Public Overrides Sub OnClick()
        ''09.05.20 추가
    End Sub

    ''' <summary>
    ''' Resolves the target layer, tracks a box, and then selects the features in that box,
    ''' replacing or adding to the layer's selection.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim pMxDocument As ESRI.ArcGIS.ArcMapUI.IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pActiveView As IActiveView = Nothing
        Dim pUID As New UIDClass

        Dim pEditor As IEditor
        Dim pEditLayers As IEditLayers
        Dim pFC As IFeatureClass
        Dim pFS As IFeatureSelection
        Dim pFLayer As IFeatureLayer
        Dim pGeoDS As IGeoDataset
        Dim pEnv As IEnvelope
        Dim pSelSet As ISelectionSet
        Dim pSelEvent As ISelectionEvents
        Dim pFeatureLayer As IFeatureLayer
        Dim pSpatialFilter As ISpatialFilter
        Dim op As Integer
        Dim pApplication As IApplication

        Dim sLayerName As String
        Dim pSR As ISpatialReference
        Dim pRubberEnv As IRubberBand

        Try

            pEditor = EditorAccess.GetEditor()
            pApplication = MapSession.MxApplication

            pMxDocument = pApplication.Document
            pMap = pMxDocument.FocusMap
            pActiveView = pMap
            pEditLayers = pEditor

            pFeatureLayer = pEditLayers.CurrentLayer

            sLayerName = SettingsAccessor.Settings.Selection_Layer

            ' The current edit layer is used only while an edit session is active; otherwise a
            ' message is shown and nothing is selected.
            If sLayerName = ResourceStrings.MsgIn(51880) Then
                If pEditor.EditState = esriEditState.esriStateEditing Then
                    pFLayer = pFeatureLayer
                Else
                    Dim nStatus As MsgBoxResult = MsgBox(ResourceStrings.MsgIn(51966), MsgBoxStyle.OkOnly, Nothing)
                    Exit Sub
                End If
            Else
                ' If the named layer is not found, the setting is reset and saved, and the
                ' editor's current layer is used instead; on this fallback path the edit state is
                ' not checked.
                pFLayer = GeoHelper.FindFeatureLayer(sLayerName)
                If IsNothing(pFLayer) Then
                    SettingsAccessor.Settings.Selection_Layer = ResourceStrings.MsgIn(51880)
                    SettingsAccessor.Settings.Save()
                    If pFeatureLayer Is Nothing Then
                        Dim nStatus As MsgBoxResult = MsgBox(ResourceStrings.MsgIn(51966), MsgBoxStyle.OkOnly, Nothing)
                        Exit Sub
                    End If
                    pFLayer = pFeatureLayer
                End If
            End If

            ' Hidden layers are refused, so features the user cannot see are never selected.
            If pFLayer.Visible = False Then
                Dim nStatus As MsgBoxResult = MsgBox(ResourceStrings.MsgIn(52025), MsgBoxStyle.OkOnly, Nothing)
                Exit Sub
            End If
            pFC = pFLayer.FeatureClass
            pGeoDS = pFC
            ' The box is later projected into this spatial reference so the query geometry matches
            ' the feature class coordinates.
            pSR = pGeoDS.SpatialReference

            pRubberEnv = New RubberEnvelope
            ' TrackNew lets the user drag the box and returns Nothing if no box results, in which
            ' case the method returns without selecting.
            pEnv = pRubberEnv.TrackNew(pActiveView.ScreenDisplay, Nothing)
            If pEnv Is Nothing Then Exit Sub

            ' Shift is a bit mask, and only an exact 1 (Shift alone) adds to the selection; for
            ' example, Shift+Ctrl gives 3, and that starts a new selection.
            If Shift = 1 Then op = 1 Else op = 0

            pEnv.SpatialReference = pMap.SpatialReference
            ' A copy is kept in map coordinates before the projection, so it can serve as the
            ' redraw area at the end.
            Dim pMapEnv As IEnvelope = CType(CType(pEnv, IClone).Clone(), IEnvelope)
            pEnv.Project(pSR)

            pSpatialFilter = New SpatialFilter
            With pSpatialFilter
                .GeometryField = pFC.ShapeFieldName
                .set_OutputSpatialReference(.GeometryField, pSR)
                ' Button 2 (right) selects only features lying wholly inside the box; any other
                ' button also selects features that merely touch it.
                If Button = 2 Then
                    .SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
                Else
                    .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                End If

                .Geometry = pEnv
            End With

            ' Refreshing the selection phase before SelectFeatures invalidates the old selection
            ' drawing; the refresh after the call draws the new one.
            pActiveView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)

            pFS = pFLayer
            If op = 1 Then
                pFS.SelectFeatures(pSpatialFilter, ESRI.ArcGIS.Carto.esriSelectionResultEnum.esriSelectionResultAdd, False)
            Else
                pFS.SelectFeatures(pSpatialFilter, ESRI.ArcGIS.Carto.esriSelectionResultEnum.esriSelectionResultNew, False)
            End If
            pSelEvent = pMap
            ' The map is told the selection changed so that listeners to its selection events are
            ' notified of the new result.
            pSelEvent.SelectionChanged()
            pActiveView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
            ' The geography redraw is limited to the tracked box in map coordinates instead of the
            ' whole view.
            pActiveView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGeography, Nothing, pMapEnv)

        Catch ex As Exception
            MsgBox(ResourceStrings.MsgIn(339) & Err.Number & ResourceStrings.MsgIn(352) & Err.Description & ResourceStrings.MsgIn(357) & Err.Source & ResourceStrings.MsgIn(52148))
        Finally
            ' The document, map and view are released explicitly as COM objects; the remaining
            ' references are only cleared.
            MapHelpers.ETReleaseObject(pMxDocument)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pActiveView)

            pEditor = Nothing
            pEditLayers = Nothing
            pFLayer = Nothing
            pFeatureLayer = Nothing
            pFC = Nothing
            pSR = Nothing
            pGeoDS = Nothing
            pRubberEnv = Nothing
            pSelSet = Nothing
            pFS = Nothing
            pSpatialFilter = Nothing
            pEnv = Nothing
        End Try


    End Sub
    ''' <summary>
    ''' Only the position is recorded here; it is used later as the dialog anchor when S is pressed.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            m_X = X
            m_Y = Y

        Catch ex As Exception
            MsgBox(ResourceStrings.MsgIn(339) & Err.Number & ResourceStrings.MsgIn(352) & Err.Description & ResourceStrings.MsgIn(357) & Err.Source & ResourceStrings.MsgIn(4808))
        End Try

    End Sub

    ''' <summary>
    ''' Nothing happens on release, because box tracking and selection finish inside OnMouseDown
    ''' through TrackNew.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

#End Region

End Class
End Namespace
