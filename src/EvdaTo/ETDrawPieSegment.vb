' An ArcGIS editor tool that adds a pie-shaped (circular sector) shape at the snapped cursor
' position to the current edit layer. OnMouseMove converts each cursor position to a map point,
' snaps it and draws it as the editor's agent. A click reads the saved radius, angle and
' direction, checks them, has GenFunRunner build the polygon, and passes it to ET_DrawPieSegment,
' which stores it inside one edit operation. The S and A keys open dialogs that change and save
' the pie parameters, or the priority or polyline policy. OnClick must run before the mouse and
' key handlers, because they use the display transformation it caches; m_bIsPolygon chooses the
' storage path.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Drawing
Imports Support

Namespace EvdaTo
''' <summary>
''' A subclass of BaseTool which is a base class for controls on Toolbars or Menus.
''' </summary>
''' <remarks></remarks>
<ComClass(ETDrawPieSegment.ClassId, ETDrawPieSegment.InterfaceId, ETDrawPieSegment.EventsId), _
 ProgId("RenveTia10.ETDrawPieSegment")> _
Public NotInheritable Class ETDrawPieSegment
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs are the class, interface and events identifiers that ComClass uses for COM
    ''' registration, so changing any of them gives the tool a new registered identity.
    ''' </summary>
    Public Const ClassId As String = "88d00384-f312-4b27-829c-ace2d25fb36f"
    Public Const InterfaceId As String = "1184109e-acca-4b3b-a889-18fa2d246fcc"
    Public Const EventsId As String = "04851058-ca39-45ac-8b35-d1fda95501f0"
#End Region

    Private m_pEditor As IEditor
    ''' <summary>
    ''' These events are handled by EditorStateChanged and EditorLayerChanged; the field is wired in
    ''' OnCreate once the editor is found.
    ''' </summary>
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    ''' <summary>
    ''' ActiveViewAfterDraw handles this map's AfterDraw, and OnClick assigns the field, so
    ''' AfterDraw is only handled after the tool has been clicked.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map
    ''' <summary>
    ''' The Enabled property returns this flag; it is set from the product-license-or-extension
    ''' check when editing starts, when the current layer changes, or in OnCreate if editing is
    ''' already under way.
    ''' </summary>
    Private m_bEnabled As Boolean
    ''' <summary>
    ''' ActiveViewAfterDraw compares this value with a resource string; on a match it refreshes the
    ''' view once and moves the state to a second resource value, so the next redraw does not
    ''' refresh again.
    ''' </summary>
    Private m_sRefreshState As String
    Private m_pActiveView As IActiveView
    Private m_pDisplayTransformation As IDisplayTransformation
    Private m_pScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' Last cursor position in screen pixels, written by OnMouseMove; OnKeyUp turns it into a map
    ''' point that places its dialogs.
    ''' </summary>
    Private m_lastX As Integer
    Private m_lastY As Integer
    Private m_bInUse As Boolean
    Private m_pLastPoint As IPoint
    Private m_pStatusBar As IStatusBar
    Private m_pEnvelope As IEnvelope
    Private m_lStartTime As Long
    Private m_pSnapEnv As ISnapEnvironment
    ''' <summary>
    ''' The current snapped map point, shared state: OnCreate creates it, each mouse move replaces
    ''' it, OnMouseMove and Refresh draw it as the agent, and OnMouseDown uses it as the pie centre.
    ''' </summary>
    Private m_pPoint As IPoint
    ''' <summary>
    ''' True while an agent is drawn at m_pPoint, so the next mouse move first inverts it away;
    ''' OnClick resets it to False.
    ''' </summary>
    Private m_bFeedbackShown As Boolean
    ''' <summary>
    ''' True for polygon layers, False for polyline layers; other shape types leave the previous
    ''' value, so it decides which store path ET_DrawPieSegment takes.
    ''' </summary>
    Private m_bIsPolygon As Boolean
    Private m_bDrawing As Boolean
    Private m_dblTolerance As Double
    Private m_bSnapped As Boolean
    Private m_pStartPoint As IPoint
    Private m_pEndPoint As IPoint

    ''' <summary>
    ''' Every constructed instance is recorded here under a lock; weak references let instances be
    ''' collected even though the list is shared.
    ''' </summary>
    Private Shared instanceRefs As New List(Of WeakReference)

#Region "Class Factory Component"

    ''' <summary>
    ''' Sets the caption, category, message, tooltip and name from the resource table, then the help
    ''' file, bitmap and cursor.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        SyncLock instanceRefs
            instanceRefs.Add(New WeakReference(Me))
        End SyncLock

        MyBase.m_category = ResourceStrings.GetResourceString(71) 'localizable text 
        MyBase.m_caption = ResourceStrings.GetResourceString(39556)  'localizable text 
        MyBase.m_message = ResourceStrings.GetResourceString(39589)  'localizable text 
        MyBase.m_toolTip = ResourceStrings.GetResourceString(39702)  'localizable text 
        MyBase.m_name = ResourceStrings.GetResourceString(39980) 'unique id, non-localizable
        MyBase.m_helpID = 1090

        MyBase.m_helpFile = MapSession.HelpFilePath

        MyBase.m_bitmap = ImageResources.circ_segment

        ' If the cursor image cannot be loaded, the exception is swallowed and m_cursor is left
        ' unset, so construction still succeeds.
        Try
            MyBase.m_cursor = New System.Windows.Forms.Cursor( _
                        New IO.MemoryStream(ImageResources.CROSS02))
        Catch ex As Exception

        End Try
    End Sub

    'Register this object into a specific category
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim sCat As String
        ' The category key is the resource format string filled with the type's GUID; registration
        ' and unregistration build it the same way, so both address the same entry.
        sCat = String.Format(ResourceStrings.GetResourceString(1), registerType.GUID)
        MxCommands.Register(sCat)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sCat As String
        sCat = String.Format(ResourceStrings.GetResourceString(1), registerType.GUID)
        MxCommands.Unregister(sCat)
    End Sub

    ''' <summary>
    ''' Non-ArcMap hooks only clear the base enabled flag, while a Nothing hook changes nothing; any
    ''' failure is shown in a message box instead of being thrown.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = CType(hook, IMxApplication)
                    m_pEditor = EditorAccess.GetEditor()
                    m_pEditorEvents = m_pEditor
                    ' When editing has not started yet, m_bEnabled stays False here, and
                    ' EditorStateChanged sets it later.
                    If m_pEditor.EditState = esriEditState.esriStateEditing Then
                        m_bEnabled = GeoHelper.IsProductLicensed(ResourceStrings.GetResourceString(3078)) Or _
                            GeoHelper.IsExtensionEnabled(ResourceStrings.GetResourceString(2053), False, False)
                    End If
                    m_pPoint = New PointClass
                    ' Using the editor as the snap environment makes OnMouseMove snap with the
                    ' editor's own snapping settings and tolerance.
                    m_pSnapEnv = m_pEditor
                Else
                    ' The Enabled property below reports m_bEnabled, not this base field.
                    MyBase.m_enabled = False
                End If
            End If
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetResourceString(71))
        End Try
    End Sub

    ''' <summary>
    ''' Returning True always lets the framework deactivate the tool.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returning True tells the framework the right-click was handled, so no context menu is shown.
    ''' </summary>
    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bEnabled
        End Get
    End Property

    ''' <summary>
    ''' Recomputes availability when editing starts and, if the tool is available, reads the current
    ''' layer's shape type; any error disables the tool and shows a message box.
    ''' </summary>
    Private Sub EditorStateChanged() Handles m_pEditorEvents.OnStartEditing
        Dim pEditLayers As IEditLayers
        Dim pFeatureClass As IFeatureClass
        Try
            m_bEnabled = GeoHelper.IsProductLicensed(ResourceStrings.GetResourceString(3078)) Or _
                GeoHelper.IsExtensionEnabled(ResourceStrings.GetResourceString(2053), False, False)
            If m_bEnabled Then
                pEditLayers = m_pEditor
                pFeatureClass = pEditLayers.CurrentLayer.FeatureClass
                If pFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline Then
                    m_bIsPolygon = False
                ElseIf pFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then
                    m_bIsPolygon = True
                End If
            End If
        Catch ex As Exception
            m_bEnabled = False
            MsgBox(ResourceStrings.GetResourceString(339) & Err.Number & ResourceStrings.GetResourceString(352) & Err.Description & ResourceStrings.GetResourceString(357) & Err.Source & ResourceStrings.GetResourceString(4546))
        End Try
    End Sub

    ''' <summary>
    ''' Same logic as EditorStateChanged, run whenever the editor's target layer changes; only the
    ''' message suffix differs.
    ''' </summary>
    Private Sub EditorLayerChanged() Handles m_pEditorEvents.OnCurrentLayerChanged
        Dim pEditLayers As IEditLayers
        Dim pFeatureClass As IFeatureClass
        Try
            m_bEnabled = GeoHelper.IsProductLicensed(ResourceStrings.GetResourceString(3078)) Or _
                GeoHelper.IsExtensionEnabled(ResourceStrings.GetResourceString(2053), False, False)
            If m_bEnabled Then
                pEditLayers = m_pEditor
                pFeatureClass = pEditLayers.CurrentLayer.FeatureClass
                If pFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline Then
                    m_bIsPolygon = False
                ElseIf pFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then
                    m_bIsPolygon = True
                End If
            End If
        Catch ex As Exception
            MsgBox(ResourceStrings.GetResourceString(339) & Err.Number & ResourceStrings.GetResourceString(352) & Err.Description & ResourceStrings.GetResourceString(357) & Err.Source & ResourceStrings.GetResourceString(4629))
        End Try
    End Sub

    Private Sub ActiveViewAfterDraw(ByVal Display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            If m_sRefreshState = ResourceStrings.GetResourceString(94) Then
                m_pActiveView.Refresh()
                m_sRefreshState = ResourceStrings.GetResourceString(101)
            End If
        Catch ex As Exception
            MsgBox(ResourceStrings.GetResourceString(339) & Err.Number & ResourceStrings.GetResourceString(352) & Err.Description & ResourceStrings.GetResourceString(357) & Err.Source & ResourceStrings.GetResourceString(4698))
        End Try
    End Sub

    ''' <summary>
    ''' Caches the focus map's view, screen display, display transformation and status bar, hooks
    ''' the map's draw events and rereads the layer type; later handlers rely on these fields.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pApp As IApplication = MapSession.MxApplication
        Dim pMxDoc As IMxDocument
        pMxDoc = pApp.Document
        Dim pEditLayers As IEditLayers

        Dim pFeatureClass As IFeatureClass
        Try
            m_pActiveView = pMxDoc.FocusMap
            m_pDisplayTransformation = m_pActiveView.ScreenDisplay.DisplayTransformation
            m_pActiveViewEvents = pMxDoc.FocusMap
            m_pScreenDisplay = m_pActiveView.ScreenDisplay
            m_pStatusBar = pApp.StatusBar
            m_lStartTime = 0
            m_bFeedbackShown = False
            pEditLayers = m_pEditor

            ' A missing current layer throws here; the empty Catch swallows it and leaves the
            ' fields already set above in place.
            pFeatureClass = pEditLayers.CurrentLayer.FeatureClass
            If pFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline Then
                m_bIsPolygon = False
            ElseIf pFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then
                m_bIsPolygon = True
            End If

        Catch

        Finally
            MapHelpers.ETReleaseObject(pMxDoc)
        End Try
    End Sub

    ''' <summary>
    ''' S edits the pie radius, angle and direction; A edits the priority (polygon layers) or the
    ''' polyline policy (polyline layers); other keys only build the placement envelope.
    ''' </summary>
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        '**** KeyCodes ****
        ' Constant    Value    Description
        'vbKeyA	        65	 A key
        'vbKeyS         83   S key

        Dim sKeyAction As String = String.Empty
        Dim ap As ChoiceWithOptionsDialog = New ChoiceWithOptionsDialog
        Dim EnvFn As TripleInputForm = New TripleInputForm
        Dim pEnvPL As IEnvelope
        Dim pPt As IPoint
        Try
            ' The last cursor position becomes a map point whose envelope, expanded by 1.1, is
            ' passed to the dialogs as the place to show them.
            pPt = m_pDisplayTransformation.ToMapPoint(m_lastX, m_lastY)
            pEnvPL = pPt.Envelope
            pEnvPL.Expand(1.1, 1.1, True)

            Dim sValue As String
            Dim dblAngle As Double, dblDirection As Double, dblRadius As Double
            Dim iPriority As Short

            If keyCode = Keys.S Then
                dblRadius = SettingsAccessor.Settings.PieRadius
                dblAngle = SettingsAccessor.Settings.PieAngle
                dblDirection = SettingsAccessor.Settings.PieDir

                ' The dialog returns its three values joined by the separator resource 12401, in
                ' the order radius, angle, direction.
                sKeyAction = EnvFn.getModalResult(ResourceStrings.GetResourceString(38691), CStr(dblRadius), _
                                CStr(dblAngle), CStr(dblDirection), ResourceStrings.GetResourceString(38726), ResourceStrings.GetResourceString(38739), _
                                ResourceStrings.GetResourceString(21163), ResourceStrings.GetResourceString(6825), ResourceStrings.GetResourceString(6825), ResourceStrings.GetResourceString(6825), _
                                False, False, False, pEnvPL)

                ' Each field is parsed on its own, and the first non-numeric one aborts without
                ' saving. For example, input 25, 90 and 45 gives radius 25, angle 90 and direction
                ' 45; a result with fewer than three parts throws in the indexing and is reported
                ' by the Catch.
                If IsNumeric(Split(sKeyAction, ResourceStrings.GetResourceString(12401))(0)) Then
                    dblRadius = CDbl(Split(sKeyAction, ResourceStrings.GetResourceString(12401))(0))
                Else
                    MsgBox(ResourceStrings.GetResourceString(12404))
                    Exit Sub
                End If

                If IsNumeric(Split(sKeyAction, ResourceStrings.GetResourceString(12401))(1)) Then
                    dblAngle = CDbl(Split(sKeyAction, ResourceStrings.GetResourceString(12401))(1))
                Else
                    MsgBox(ResourceStrings.GetResourceString(12404))
                    Exit Sub
                End If

                If IsNumeric(Split(sKeyAction, ResourceStrings.GetResourceString(12401))(2)) Then
                    dblDirection = CDbl(Split(sKeyAction, ResourceStrings.GetResourceString(12401))(2))
                Else
                    MsgBox(ResourceStrings.GetResourceString(12404))
                    Exit Sub
                End If

                ' This check matches the one in OnMouseDown: radius above 0, angle in (0, 360]
                ' and direction in [0, 360].
                If dblRadius <= 0 Or dblAngle <= 0 Or dblAngle > 360.0# Or dblDirection < 0 Or dblDirection > 360.0# Then
                    MsgBox(ResourceStrings.GetResourceString(38758))
                    Exit Sub
                End If

                ' Settings are written only after all three values pass, so bad input never
                ' changes the stored pie.
                SettingsAccessor.Settings.PieRadius = dblRadius
                SettingsAccessor.Settings.PieAngle = dblAngle
                SettingsAccessor.Settings.PieDir = dblDirection

                SettingsAccessor.Settings.Save()

            ElseIf keyCode = Keys.A Then
                ' On polygon layers the priority is shown as text and converted back with
                ' TextToPriority; on polyline layers the chosen policy text is stored as it
                ' stands.
                If m_bIsPolygon Then
                    iPriority = SettingsAccessor.Settings.Priority
                    sValue = MapHelpers.PriorityToText(CStr(iPriority))
                    sKeyAction = ap.getModalResult(ResourceStrings.GetResourceString(2058), ResourceStrings.GetResourceString(2081), sValue, pEnvPL, ResourceStrings.GetResourceString(2112))
                    ' An empty result (for example a cancelled dialog) leaves the setting
                    ' unchanged, but Save below still runs.
                    If Len(sKeyAction) > 0 Then
                        iPriority = CShort(MapHelpers.TextToPriority(sKeyAction))
                        SettingsAccessor.Settings.Priority = iPriority
                    End If
                Else
                    sValue = SettingsAccessor.Settings.Pl_PolygonAction
                    sKeyAction = ap.getModalResult(ResourceStrings.GetResourceString(36048), ResourceStrings.GetResourceString(1178), sValue, pEnvPL, ResourceStrings.GetResourceString(36087))
                    If Len(sKeyAction) > 0 Then
                        SettingsAccessor.Settings.Pl_PolygonAction = sKeyAction
                    End If
                End If

                SettingsAccessor.Settings.Save()

            End If

        Catch ex As Exception
            MsgBox(Err.Description & ResourceStrings.GetResourceString(106))
        Finally
            ' Both dialogs are created for every key press, so both are disposed here whatever key
            ' was pressed.
            ap.Dispose()
            EnvFn.Dispose()
        End Try
    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    ''' <summary>
    ''' The click's X and Y are ignored; the pie is built at m_pPoint, the point snapped during the
    ''' last mouse move.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim currentTime As Long
        Dim rtrnValue As Boolean
        Dim bEditorOk As Boolean
        Dim ArcRadius As Double, ArcAngle As Double, ArcDirection As Double
        Dim pMxDoc As IMxDocument = Nothing
        Dim pPolygon As IPolygon
        Dim pPt As IPoint
        Dim pApp As IApplication
        Dim pEditLayers As IEditLayers
        Dim pFeatureClass As IFeatureClass
        Dim pFLayer As IFeatureLayer
        Dim pMap As IMap
        Dim pAppRef As AppRef
        Try

            ' The shared runner is created on first use, and later calls from either method reuse
            ' it.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRun
            End If

            ArcRadius = SettingsAccessor.Settings.PieRadius
            ArcAngle = SettingsAccessor.Settings.PieAngle
            ArcDirection = SettingsAccessor.Settings.PieDir

            ' These are the same ranges OnKeyUp enforces. For example, angle 360 and direction 360
            ' pass, but angle 0 or radius 0 are rejected with their own messages.
            If ArcRadius <= 0 Then
                MsgBox(ResourceStrings.GetResourceString(38847))
                Exit Sub
            End If

            If ArcAngle <= 0 Or ArcAngle > 360.0# Then
                MsgBox(ResourceStrings.GetResourceString(38997))
                Exit Sub
            End If

            If ArcDirection < 0 Or ArcDirection > 360.0# Then
                MsgBox(ResourceStrings.GetResourceString(39189))
                Exit Sub
            End If

            ' If the editor check fails, the method returns quietly with nothing built.
            bEditorOk = MapHelpers.CheckEditor(m_pEditor)
            If Not bEditorOk Then Exit Sub
            pPt = m_pPoint
            pApp = MapSession.MxApplication
            pMxDoc = pApp.Document
            pMap = pMxDoc.FocusMap
            pEditLayers = m_pEditor
            pFLayer = pEditLayers.CurrentLayer
            pFeatureClass = pFLayer.FeatureClass

            pAppRef = MapSession.MxApplication
            ' The runner builds the sector from the layer's feature class, the centre point and
            ' the three settings; a Nothing result means nothing is stored.
            pPolygon = MapSession.GenFunRunner.ET_CreatePieSegment(pFeatureClass, pPt, ArcRadius, ArcAngle, _
                                                  ArcDirection, pAppRef)

            If Not pPolygon Is Nothing Then
                rtrnValue = ET_DrawPieSegment(pPolygon)
            End If

        Catch ex As Exception
            MsgBox(ResourceStrings.GetResourceString(339) & Err.Number & ResourceStrings.GetResourceString(352) & Err.Description & ResourceStrings.GetResourceString(357) & Err.Source & ResourceStrings.GetResourceString(39373) & CStr(currentTime))
        Finally
            MapHelpers.ETReleaseObject(pMxDoc)
        End Try
    End Sub

    ''' <summary>
    ''' The agent is drawn by inversion, so inverting the old point erases it and inverting the new
    ''' point draws it; skipping the erase step would leave stale marks on screen.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try

            m_lastX = X
            m_lastY = Y

            If m_bFeedbackShown = True Then

                m_pEditor.InvertAgent(m_pPoint, 0)

            End If

            m_bFeedbackShown = True

            m_pPoint = m_pDisplayTransformation.ToMapPoint(X, Y)

            Dim bSnap As Boolean
            ' SnapPoint may move m_pPoint in place onto a snap target within tolerance, so the
            ' agent and a later click use the snapped location.
            bSnap = m_pSnapEnv.SnapPoint(m_pPoint)

            m_pEditor.InvertAgent(m_pPoint, 0)

        Catch ex As Exception
            MsgBox(ResourceStrings.GetResourceString(339) & Err.Number & ResourceStrings.GetResourceString(352) & Err.Description & ResourceStrings.GetResourceString(357) & Err.Source & ResourceStrings.GetResourceString(39454))
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

    ''' <summary>
    ''' On repaint, the agent is inverted again at m_pPoint on the given device context so the
    ''' feedback survives screen redraws.
    ''' </summary>
    Public Overrides Sub Refresh(ByVal hDC As Integer)
        'Refresh Feedback
        m_pEditor.InvertAgent(m_pPoint, hDC)
    End Sub

    Public Overrides Sub OnDblClick()

    End Sub

    ''' <summary>
    ''' Stores the given sector in the current edit layer inside one edit operation, refreshes its
    ''' table and invalidates the changed screen area. It returns the runner's result, or False on
    ''' any error.
    ''' </summary>
    Private Function ET_DrawPieSegment(ByVal pCurve As ICurve) As Boolean
        Dim bPolylineIsArea As Boolean
        Dim PriorityNum As Short
        Dim Priority As Long
        Dim dblDenseTol1, dblDenseTol2 As Double
        Dim rtnValue As Boolean
        Dim featureCount As Integer
        Dim pEditLayers As IEditLayers
        Dim pFeatureClass As IFeatureClass
        Dim pFLayer As IFeatureLayer
        Dim pGeoDataset As IGeoDataset
        Dim pSpatialRef As ISpatialReference
        Dim pInvalidArea As ESRI.ArcGIS.Geodatabase.IInvalidArea
        Dim pMap As IMap
        Dim pMxDoc As IMxDocument = Nothing
        pMap = Nothing
        Dim OpStr As String = ResourceStrings.GetResourceString(571)
        Dim strPolyPolicy As String
        Dim bPolyIsArea As Boolean, bAddressOver As Boolean
        Dim pApp As IApplication
        Dim pTopo As ITopologicalOperator2
        Dim sOpStr As String
        Dim pArea As IPolygon, pRunAppRef As AppRef
        Dim bOpStarted As Boolean
        Try

            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRun

            bPolyIsArea = SettingsAccessor.Settings.True_Arcs

            ' Polygon layers need only the priority. For polyline layers, policy resources 3094
            ' and 9005 keep the 3083 and 8994 operations but set bPolylineIsArea True; a policy
            ' that matches no case keeps OpStr at 571 with bPolylineIsArea False.
            If m_bIsPolygon Then
                PriorityNum = SettingsAccessor.Settings.Priority
            Else
                strPolyPolicy = SettingsAccessor.Settings.Pl_PolygonAction
                sOpStr = strPolyPolicy
                Select Case sOpStr
                    Case ResourceStrings.GetResourceString(571)
                        bPolylineIsArea = True
                        OpStr = ResourceStrings.GetResourceString(571)
                    Case ResourceStrings.GetResourceString(3083)
                        bPolylineIsArea = False
                        OpStr = ResourceStrings.GetResourceString(3083)
                    Case ResourceStrings.GetResourceString(3094)
                        bPolylineIsArea = True
                        OpStr = ResourceStrings.GetResourceString(3083)
                    Case ResourceStrings.GetResourceString(8994)
                        bPolylineIsArea = False
                        OpStr = ResourceStrings.GetResourceString(8994)
                    Case ResourceStrings.GetResourceString(9005)
                        bPolylineIsArea = True
                        OpStr = ResourceStrings.GetResourceString(8994)
                End Select
            End If

            dblDenseTol1 = SettingsAccessor.Settings.DenTol1
            dblDenseTol2 = SettingsAccessor.Settings.DenTol2

            ' Only when both tolerances are zero are both replaced with 0.1; a single zero is
            ' kept.
            If dblDenseTol2 = 0 And dblDenseTol1 = 0 Then
                dblDenseTol2 = 0.1
                dblDenseTol1 = 0.1
            End If

            pApp = MapSession.MxApplication
            pMxDoc = pApp.Document

            pMap = pMxDoc.FocusMap
            pEditLayers = m_pEditor
            pFLayer = pEditLayers.CurrentLayer
            pFeatureClass = pFLayer.FeatureClass
            pGeoDataset = pFLayer

            pSpatialRef = pGeoDataset.SpatialReference
            pInvalidArea = New InvalidArea

            ' The curve is tagged with the map's spatial reference and then projected into the
            ' layer's, so it is stored in layer coordinates.
            pCurve.SpatialReference = pMap.SpatialReference
            pCurve.Project(pSpatialRef)

            ' Clearing IsKnownSimple makes Simplify do a full pass that fixes ring orientation and
            ' self-overlaps before the shape is stored.
            pTopo = pCurve
            pTopo.IsKnownSimple = False
            pTopo.Simplify()

            ' The count computed against the curve is used only by the polyline path.
            featureCount = GeoHelper.CountFeatures(pCurve, pFeatureClass, pSpatialRef, ResourceStrings.GetResourceString(266))

            ' bOpStarted tracks the open operation so the Catch aborts it only if it was actually
            ' started, and never after StopOperation has committed it.
            m_pEditor.StartOperation()
            bOpStarted = True

            bAddressOver = SettingsAccessor.Settings.AddressOver

            ' Both runners receive pInvalidArea, so the screen region they change can be redrawn
            ' below.
            If m_bIsPolygon Then
                pArea = pCurve
                pRunAppRef = MapSession.MxApplication
                rtnValue = MapSession.GenFunRunner.ET_AddPolygonRun(pFLayer, pArea, PriorityNum, _
                    pInvalidArea, pRunAppRef)
            Else
                pArea = pCurve
                pRunAppRef = MapSession.MxApplication
                rtnValue = MapSession.GenFunRunner.ET_PolygonAsPolylineRun(pFLayer, pArea, _
                    pInvalidArea, featureCount, bPolylineIsArea, OpStr, _
                    bAddressOver, pRunAppRef)
            End If

            ' The operation is committed under a resource-named label, which is what the user sees
            ' in the undo list.
            m_pEditor.StopOperation(ResourceStrings.GetResourceString(39517))
            bOpStarted = False

            TableRefresher.ET_RefreshTable(pFLayer)

            pInvalidArea.Display = m_pEditor.Display

            ' The invalidated area is redrawn in every screen cache on the editor's display, so
            ' the new shape appears without a full refresh.
            pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)

            ET_DrawPieSegment = rtnValue
        Catch ex As Exception
            If bOpStarted Then m_pEditor.AbortOperation()
            MsgBox(ResourceStrings.GetResourceString(339) & Err.Number & ResourceStrings.GetResourceString(352) & Err.Description & ResourceStrings.GetResourceString(357) & Err.Source & ResourceStrings.GetResourceString(36485) & CStr(Priority))
            ET_DrawPieSegment = False
        Finally
            ' pMxDoc and pMap are released through ETReleaseObject; the other interface locals are
            ' only set to Nothing.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            pEditLayers = Nothing
            pFLayer = Nothing
            pGeoDataset = Nothing
            pSpatialRef = Nothing
            pFeatureClass = Nothing
            pInvalidArea = Nothing
        End Try
    End Function

#End Region
End Class
End Namespace
