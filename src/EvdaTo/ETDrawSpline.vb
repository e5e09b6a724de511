' Implements an ArcMap editing tool that lets the user sketch a Bezier curve on the map and store
' it as a new feature in the editor's current layer. OnCreate hooks the editor, whose
' start-editing and current-layer-changed events recompute whether the tool is enabled and which
' geometry the current layer takes. OnClick then caches the focus map's view, display
' transformation and screen display. Each mouse move snaps the cursor into mCommand_IPoint, and
' each mouse down feeds that snapped point, not the raw click, into the curve feedback. A double
' click stops the feedback, densifies the curve, projects it into the layer's spatial reference
' and hands it to the GenFunRunner inside one edit operation, while the S and A keys edit the
' stored settings that the double click reads.
Imports System
Imports System.Text

Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI
Imports Support

Namespace EvdaTo
    ''' <summary>
    ''' Exposed to COM under the three GUIDs below and the ProgId, so ArcMap can create the tool by
    ''' class id; BaseTool supplies the command and tool plumbing that the overrides below
    ''' customise.
    ''' </summary>
    <ComClass(ETDrawSpline.ClassId, ETDrawSpline.InterfaceId, ETDrawSpline.EventsId), ProgId("RenveTia10.ETDrawSpline")> _
    Public NotInheritable Class ETDrawSpline
        Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "Global variables"
        ''' <summary>
        ''' Class id given to the ComClass attribute; the registration functions build their
        ''' category key from the registered type's GUID, which this value sets.
        ''' </summary>
        Public Const ClassId As String = "136b4081-2a65-40a9-9c45-9bde903cf232"
        Public Const InterfaceId As String = "d54586f8-f0e1-41b6-83b0-55f7037b56c8"
        Public Const EventsId As String = "a5fea82a-7c17-4dea-bddb-b3667de53fb2"

        'Declare global variables
        Private moCommand_Editor As IEditor
        ''' <summary>
        ''' Editor as an event source; assigning the editor to it in OnCreate connects the
        ''' OnStartEditing and OnCurrentLayerChanged handlers below.
        ''' </summary>
        Private WithEvents m_pEditorEvents As Editor 'ArcMap.Editor
        ''' <summary>
        ''' Focus map as an event source, assigned in OnClick, so its AfterDraw reaches
        ''' mCommand_DrawStatus_OnAfterDraw.
        ''' </summary>
        Private WithEvents m_pActiveViewEvents As Map    'Active View Events
        ''' <summary>
        ''' Backing value for Enabled; it stays False until an edit session is found at creation or
        ''' the editor later starts one.
        ''' </summary>
        Private miCommand_Enabled As Boolean
        ''' <summary>
        ''' Compared in the AfterDraw handler to decide whether one extra refresh is due.
        ''' </summary>
        Private msCommand_DrawStatus As String

        ' The current view, (Data view or PageLayout view).
        Private mCommand_ActiveView As IActiveView

        ' The display transformation for converting between map and screen units.
        Private mCommand_DisplayTransformation As IDisplayTransformation

        ' Screen display.
        Private mCommand_ScreenDisplay As IScreenDisplay

        ' Current window position.
        Private mCommand_WindowX As Integer
        ''' <summary>
        ''' Together with mCommand_WindowX, the cursor position in window pixels from the last mouse
        ''' move; OnKeyUp converts it to a map point for its dialogs.
        ''' </summary>
        Private mCommand_WindowY As Integer

        ' Whether an invert point is currently displayed.
        Private mCommand_IsPointDisplayed As Boolean

        ' FeedbackObject.
        Private mCommand_LineFeedback As INewBezierCurveFeedback

        ' First point of this command.
        Private mCommand_FirstPoint As IPoint


        ' Status Bar.
        Private mCommand_StatusBar As IStatusBar


        Private mCommand_TrackingRectangle As IEnvelope

        ' Count number of clicks.
        Private mCommand_NumberOfClicks As Long

        'Snap
        Private mCommand_SnapEnvironment As ISnapEnvironment
        ''' <summary>
        ''' Last cursor location in map units after snapping: written by OnMouseMove, read by
        ''' OnMouseDown as the next curve vertex and by Refresh to redraw the snap marker.
        ''' </summary>
        Private mCommand_IPoint As IPoint
        ''' <summary>
        ''' True while the snap marker is drawn; InvertAgent draws by inversion, so drawing at the
        ''' same point again erases it, and this flag says whether that erase is due.
        ''' </summary>
        Private mIsInverted As Boolean

        ' boolean indicating if line or polygon
        Private blnIsPolyline As Boolean
#End Region

#Region "COM Registration Function(s)"
        ''' <summary>
        ''' Called on COM registration to add the tool to ArcMap's command category.
        ''' </summary>
        <ComRegisterFunction(), ComVisible(False)> _
        Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
            ' Required for ArcGIS Component Category Registrar support
            ArcGISCategoryRegistration(registerType)

        End Sub

        ''' <summary>
        ''' Counterpart of RegisterFunction, removing the category entry on unregistration.
        ''' </summary>
        <ComUnregisterFunction(), ComVisible(False)> _
        Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
            ' Required for ArcGIS Component Category Registrar support
            ArcGISCategoryUnregistration(registerType)

        End Sub

#Region "ArcGIS Component Category Registrar generated code"
        Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
            ' The doubled braces are escapes, so a GUID g becomes the key
            ' HKEY_CLASSES_ROOT\CLSID\{g} handed to MxCommands.
            Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
            MxCommands.Register(regKey)

        End Sub
        Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
            Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
            MxCommands.Unregister(regKey)

        End Sub

#End Region
#End Region

#Region "Class constructor and destructor"

        ''' <summary>
        ''' Fills the BaseTool caption, category, tooltip, name, help and bitmap from the resource
        ''' table and help settings.
        ''' </summary>
        Public Sub New()
            MyBase.New()


            m_category = ResourceStrings.GetString(71)
            m_caption = ResourceStrings.GetString(40672)
            m_message = ResourceStrings.GetString(40672)
            m_toolTip = ResourceStrings.GetString(40699)
            m_name = ResourceStrings.GetString(40909)
            m_helpID = 1014
            m_helpFile = MapSession.HelpFilePath
            m_bitmap = ImageResources.draw_spline1

            ' Initialize cursor
            Try
                ' The cursor is built from embedded image bytes; if that fails the exception is
                ' swallowed and m_cursor is simply left unset.
                Dim MemStream As New System.IO.MemoryStream(ImageResources.CROSS02)
                m_cursor = New Cursor(MemStream)
            Catch ex As Exception
            End Try
        End Sub

#End Region

#Region "Methods"
        ''' <summary>
        ''' Runs once when ArcMap creates the tool. Only an IMxApplication hook is accepted; it is
        ''' stored in MapSession for the other methods, the editor is hooked for events, and the
        ''' enabled state is computed here only if an edit session is already running, otherwise it
        ''' waits for OnStartEditing.
        ''' </summary>
        Public Overrides Sub OnCreate(ByVal hook As Object)
            Try
                If Not hook Is Nothing Then
                    If TypeOf hook Is IMxApplication Then
                        MapSession.MxApplication = hook

                        moCommand_Editor = EditorAccess.GetEditor()


                        m_pEditorEvents = moCommand_Editor
                        If moCommand_Editor.EditState = esriEditState.esriStateEditing Then
                            miCommand_Enabled = GeoHelper.GetSetButtonStates(ResourceStrings.GetString(3078)) Or GeoHelper.checkEditLayers(ResourceStrings.GetString(2053), False, False)
                        End If

                        ' Gives mCommand_IPoint a point before the first mouse move, so a mouse
                        ' down or Refresh before any move still has one to use.
                        mCommand_IPoint = New PointClass
                        ' The editor also serves as the snap environment used by OnMouseMove.
                        mCommand_SnapEnvironment = moCommand_Editor
                    Else
                        m_enabled = False
                    End If
                End If
            Catch pError As Exception
                ' The legacy Err object mirrors the caught exception, so its description is shown.
                MsgBox(Err.Description, , ResourceStrings.GetString(71))
            End Try
        End Sub

        ''' <summary>
        ''' Returning True lets ArcMap always switch away from this tool.
        ''' </summary>
        Public Overrides Function Deactivate() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Returning True marks the right click as handled, so ArcMap shows no context menu of its
        ''' own while the tool is active.
        ''' </summary>
        Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
            Return True
        End Function

        ' Update enabled state of the command.
        Public Overrides ReadOnly Property Enabled() As Boolean
            Get
                Return miCommand_Enabled
            End Get
        End Property

        ''' <summary>
        ''' Runs when editing starts. The tool is enabled when either helper check passes; then the
        ''' current layer's shape type sets blnIsPolyline, which becomes True for polygon layers and
        ''' False for polyline layers and keeps its last value for any other shape type. Any error
        ''' disables the tool.
        ''' </summary>
        Private Sub moCommand_EnableButtons() Handles m_pEditorEvents.OnStartEditing
            Dim pEditLayers As IEditLayers
            Dim pFeatureClass As IFeatureClass

            Try

                miCommand_Enabled = GeoHelper.GetSetButtonStates(ResourceStrings.GetString(3078)) Or GeoHelper.checkEditLayers(ResourceStrings.GetString(2053), False, False)

                If miCommand_Enabled = True Then
                    pEditLayers = moCommand_Editor
                    pFeatureClass = pEditLayers.CurrentLayer.FeatureClass

                    If pFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline Then
                        blnIsPolyline = False
                    ElseIf pFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then
                        blnIsPolyline = True
                    Else
                        'do nothing
                    End If

                End If

            Catch pError As Exception
                miCommand_Enabled = False
                MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description _
                    & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546), , Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Same check as on start of editing, rerun whenever the editor's target layer changes so
        ''' the polygon-or-polyline choice follows it; unlike that handler, the Catch here leaves
        ''' miCommand_Enabled as it was.
        ''' </summary>
        Private Sub moCommand_EnableButtonsPopupComponent() Handles m_pEditorEvents.OnCurrentLayerChanged
            Dim pEditLayers As IEditLayers
            Dim pFeatureClass As IFeatureClass

            Try

                miCommand_Enabled = GeoHelper.GetSetButtonStates(ResourceStrings.GetString(3078)) Or GeoHelper.checkEditLayers(ResourceStrings.GetString(2053), False, False)

                If miCommand_Enabled = True Then
                    pEditLayers = moCommand_Editor
                    pFeatureClass = pEditLayers.CurrentLayer.FeatureClass

                    If pFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline Then
                        blnIsPolyline = False
                    ElseIf pFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then
                        blnIsPolyline = True
                    Else
                        'do nothing
                    End If

                End If

            Catch pError As Exception
                MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description _
                    & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629), , Nothing)
            End Try

        End Sub

        ''' <summary>
        ''' After each draw of the focus map, if the status holds string 94 the view is refreshed
        ''' once and the status moved to string 101, so the draw caused by that refresh does not
        ''' refresh again.
        ''' </summary>
        Private Sub mCommand_DrawStatus_OnAfterDraw( _
            ByVal display As ESRI.ArcGIS.Display.IDisplay, _
            ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) _
            Handles m_pActiveViewEvents.AfterDraw

            Try
                If msCommand_DrawStatus = ResourceStrings.GetString(94) Then
                    mCommand_ActiveView.Refresh()
                    msCommand_DrawStatus = ResourceStrings.GetString(101)
                End If
            Catch pError As Exception
                MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description _
                 & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698), , Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Runs when the user picks the tool. Caches the view, display transformation and screen
        ''' display that the mouse and key handlers use, so those handlers rely on this running
        ''' first; also resets the click count and marker flag and rereads the current layer's shape
        ''' type.
        ''' </summary>
        Public Overrides Sub OnClick()
            ' Get the active view and focus map.
            Dim Application As IApplication = CType(MapSession.MxApplication, IApplication)
            Dim ArcMap As IMxDocument = CType(Application.Document, IMxDocument)
            Dim EditLayers As IEditLayers
            Dim FeatureClass As IFeatureClass
            Dim obj As Object

            Try

                mCommand_ActiveView = CType(ArcMap.FocusMap, IActiveView)
                mCommand_DisplayTransformation = mCommand_ActiveView.ScreenDisplay.DisplayTransformation

                ' Rewires the AfterDraw handler to whichever map currently has focus.
                m_pActiveViewEvents = ArcMap.FocusMap
                mCommand_ScreenDisplay = mCommand_ActiveView.ScreenDisplay
                mCommand_StatusBar = Application.StatusBar

                mCommand_NumberOfClicks = 0
                mIsInverted = False

                ' logic for polyline vs. polygon

                EditLayers = CType(moCommand_Editor, IEditLayers)
                ' A layer of any other shape type leaves blnIsPolyline at its previous value.
                FeatureClass = EditLayers.CurrentLayer.FeatureClass
                If FeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline Then
                    blnIsPolyline = False
                ElseIf FeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then
                    blnIsPolyline = True
                Else
                    'do nothing
                End If
            Catch pError As Exception
                MsgBox(Err.Description, , ResourceStrings.GetString(71))
            Finally
                ' Only the document reference is released; the view and display stay held in
                ' fields for the other handlers.
                obj = ArcMap
                MapHelpers.ETReleaseObject(obj)
            End Try
        End Sub

        ''' <summary>
        ''' S edits the densify tolerances and A edits the add options; both are stored in the
        ''' shared settings and read by the next double click. Other keys only build the search
        ''' envelope and do nothing more.
        ''' </summary>
        Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
            ' See ArcMap Help: Customizing>Modifier Key>Default modifier keys for ArcMap

            'mimic arcmap behavior
            Dim pSFH As New ChoiceWithOptionsDialog


            Try
                ' Map point under the last cursor position from OnMouseMove, grown into a small
                ' envelope that is passed to each dialog.
                Dim pPoint As IPoint = mCommand_DisplayTransformation.ToMapPoint(mCommand_WindowX, mCommand_WindowY)
                Dim pSearchEnvelope As IEnvelope = pPoint.Envelope
                pSearchEnvelope.Expand(1.1, 1.1, True)

                Select Case keyCode
                    Case Keys.S
                        'simplify (remove pts) - use user specified tolerance

                        Dim databuffer As String
                        Dim output_variables As New DualInputDialog()
                        Dim tolerance1 As Double = SettingsAccessor.Settings.DenTol1
                        Dim tolerance2 As Double = SettingsAccessor.Settings.DenTol2

                        ' The dialog is seeded with the saved tolerances, so accepting it
                        ' unchanged returns them again.
                        databuffer = output_variables.getModalResult(ResourceStrings.GetString(12344), tolerance1, tolerance2, "Click 'OK' to accept or change input variables.", "Simplify Active Element", ResourceStrings.GetString(6825), ResourceStrings.GetString(6825), False, False, pSearchEnvelope)
                        ' The dialog returns both tolerances joined by string 12401. Any
                        ' non-numeric part aborts without saving.
                        If IsNumeric(Split(databuffer, ResourceStrings.GetString(12401))(0)) Then
                            tolerance1 = Split(databuffer, ResourceStrings.GetString(12401))(0)
                        Else
                            MsgBox("Not an integer value")
                            Exit Sub
                        End If
                        ' If the returned text lacks the separator, Split yields one element,
                        ' index 1 raises, and the Catch below reports the error; no setting is
                        ' changed.
                        If IsNumeric(Split(databuffer, ResourceStrings.GetString(12401))(1)) Then
                            tolerance2 = Split(databuffer, ResourceStrings.GetString(12401))(1)
                        Else
                            MsgBox("Not an integer value")
                            Exit Sub
                        End If

                        ' DenTol1 is the maximum segment length and must be above zero, DenTol2
                        ' the maximum deviation and must be zero or more; for example 2 and 0 are
                        ' kept, while 0 and 1 are rejected and nothing is saved.
                        If tolerance1 <= 0 Or tolerance2 < 0 Then
                            MsgBox(ResourceStrings.GetString(12453))
                            Exit Sub
                        End If
                        SettingsAccessor.Settings.DenTol1 = tolerance1
                        SettingsAccessor.Settings.DenTol2 = tolerance2
                        ' Reached only when both values passed the checks above.
                        SettingsAccessor.Settings.Save()


                    Case Keys.A
                        'add a line
                        Dim databuffer As String
                        ' blnIsPolyline is True for polygon layers, so this branch edits the
                        ' priority that moCommand_SplitSegment passes as DensifyPts when a polygon
                        ' is added.
                        If blnIsPolyline = True Then
                            Dim priority As Short
                            Dim sendpriority As String

                            priority = SettingsAccessor.Settings.Priority

                            ' The stored Short is shown by its short name and the chosen name is
                            ' converted back; an empty result keeps the old priority.
                            sendpriority = MapHelpers.GetShortName(CStr(priority))
                            databuffer = pSFH.getModalResult(ResourceStrings.GetString(2058), ResourceStrings.GetString(2081), sendpriority, pSearchEnvelope, ResourceStrings.GetString(2112))

                            If Len(databuffer) > 0 Then
                                priority = MapHelpers.GetPriorityFromName(databuffer)
                                SettingsAccessor.Settings.Priority = priority
                            End If


                        Else
                            ' Polyline layers: the chosen action text is stored as is and later
                            ' matched against strings 571, 3083 and 3094 in
                            ' moCommand_SplitSegment.
                            Dim sDefault_PolylineAction As String
                            sDefault_PolylineAction = SettingsAccessor.Settings.Pl_PolylineAction
                            databuffer = pSFH.getModalResult(ResourceStrings.GetString(1153), ResourceStrings.GetString(1178), sDefault_PolylineAction, pSearchEnvelope, ResourceStrings.GetString(1205))

                            If Len(databuffer) > 0 Then
                                SettingsAccessor.Settings.Pl_PolylineAction = databuffer
                            End If
                        End If
                        ' Saved even when the dialog returned nothing, in which case the stored
                        ' values are unchanged.
                        SettingsAccessor.Settings.Save()
                End Select

            Catch pError As Exception

                MsgBox(Err.Description & ResourceStrings.GetString(106))

            End Try

        End Sub

        Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

        End Sub

        ''' <summary>
        ''' The first click with no curve in progress creates a Bezier feedback on the cached screen
        ''' display and records its start point; later clicks append vertices and count them. Each
        ''' vertex is the snapped point from the last mouse move, not this click's X and Y, so it
        ''' lands where the snap marker showed.
        ''' </summary>
        Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

            Dim mapDoc As IMxDocument = Nothing
            Dim mMap As IMap = Nothing
            Dim pPoint As IPoint
            Dim msg As String

            Try
                pPoint = mCommand_IPoint
                pPoint = mCommand_IPoint

                If mCommand_LineFeedback Is Nothing Then
                    mCommand_LineFeedback = New NewBezierCurveFeedbackClass
                    mCommand_LineFeedback.Display = mCommand_ScreenDisplay
                    'start the feedback
                    mCommand_LineFeedback.Start(pPoint)

                    ' Kept so moCommand_SplitSegment can close a polygon by adding it again;
                    ' OnMouseMove replaces mCommand_IPoint with a new point object instead of
                    ' changing it, so this reference keeps the start position.
                    mCommand_FirstPoint = pPoint  'starting point of edit session

                    mCommand_NumberOfClicks = 1

                Else
                    ' Later clicks append the snapped point as the next vertex.
                    mCommand_LineFeedback.AddPoint(pPoint)

                    mCommand_NumberOfClicks = mCommand_NumberOfClicks + 1
                End If


            Catch pError As Exception
                msg = ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description _
                & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(1275)
                MsgBox(msg)
            Finally
            End Try

        End Sub

        ''' <summary>
        ''' Keeps the snap marker and the curve end under the cursor. The window position is saved
        ''' for OnKeyUp, the previous marker erased, the pixel position converted through the
        ''' display transformation cached in OnClick, snapped by the editor and drawn, and the
        ''' feedback end moved to it.
        ''' </summary>
        Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
            Dim sMsg As String
            Dim pTempPoint As IPoint

            Try
                ' Save the current mouse co-ords.
                mCommand_WindowX = X
                mCommand_WindowY = Y

                ' An point display element is used to highlight the closest point in the target feature
                ' (  within snapping tolerance) when the mouse is moved. A point display element is used
                ' for display performance. The alternative is to draw the highlighted feature geometry.
                ' Erase previous point display element if still displayed.
                If mIsInverted Then moCommand_Editor.InvertAgent(mCommand_IPoint, 0)
                ' The erase above used the old mCommand_IPoint, so it has to run before that field
                ' is replaced; from here on a marker is always drawn.
                mIsInverted = True

                ' Create a new point display element at the current mouse co-ords.
                mCommand_IPoint = mCommand_DisplayTransformation.ToMapPoint(X, Y)

                ' Try to snap the co-ords to the closest point in the target feature.
                Dim snapped As Boolean = mCommand_SnapEnvironment.SnapPoint(mCommand_IPoint)

                ' Display the point display element.
                moCommand_Editor.InvertAgent(mCommand_IPoint, 0)

                ' Once a curve is started, its rubber-band end follows the snapped point.
                If Not mCommand_LineFeedback Is Nothing Then
                    pTempPoint = mCommand_IPoint
                    mCommand_LineFeedback.MoveTo(pTempPoint)
                End If
            Catch pError As Exception
                sMsg = ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description _
                & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(443)
                MsgBox(sMsg)
            End Try
        End Sub

        Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        End Sub

        ''' <summary>
        ''' Called by ArcMap when the window is redrawn, with the device context to draw on; both
        ''' redraws target hDC rather than the cached screen display. The view and screen display
        ''' are re-read because the focus map can change, while the display transformation is still
        ''' only set in OnClick. Errors are ignored.
        ''' </summary>
        Public Overrides Sub Refresh(ByVal hDC As Integer)
            Dim Application As IApplication = CType(MapSession.MxApplication, IApplication)
            Dim ArcMap As IMxDocument = CType(Application.Document, IMxDocument)
            Dim obj As Object

            Try
                ' Erase any highlighted points.
                moCommand_Editor.InvertAgent(mCommand_IPoint, hDC)
                ' Erase any captured polyline.
                If mCommand_LineFeedback IsNot Nothing Then mCommand_LineFeedback.Refresh(hDC)

                ' Set active view and screen display (this may change).
                mCommand_ActiveView = CType(ArcMap.FocusMap, IActiveView)
                mCommand_ScreenDisplay = mCommand_ActiveView.ScreenDisplay

            Catch ex As Exception
            Finally
                ' Only the document reference is released; the re-read view stays in its field.
                obj = ArcMap
                MapHelpers.ETReleaseObject(obj)
            End Try
        End Sub

        ''' <summary>
        ''' A double click finishes and stores the curve.
        ''' </summary>
        Public Overrides Sub OnDblClick()
            moCommand_SplitSegment()
        End Sub

        ''' <summary>
        ''' Reads the add settings, picks an XY tolerance and the matching decimal places, and stops
        ''' the feedback. With more than two clicks it densifies the curve, projects it from the
        ''' map's to the layer's spatial reference and, inside one edit operation, passes it to
        ''' ET_AddPolygonRun for polygon layers or ET_AddPolyline for polyline layers. Finally
        ''' always clears the feedback, so the next mouse down starts a new curve.
        ''' </summary>
        Private Sub moCommand_SplitSegment()
            Dim mapDoc As IMxDocument = Nothing
            Dim mMap As IMap = Nothing
            Dim pEditLayers As IEditLayers

            Dim pFeatureClass As IFeatureClass
            Dim pFLayer As IFeatureLayer
            Dim pGDS As IGeoDataset
            Dim pGeometry As IGeometry
            Dim pMGeometry As IGeometry
            Dim pFeatBuf As IFeatureBuffer = Nothing
            Dim pFCur As IFeatureCursor = Nothing
            Dim bSuccess As Boolean
            Dim pSRS As ISpatialReference
            Dim pInvalidArea As IInvalidArea
            Dim bPolyline As Boolean = True
            Dim polyCurve As IPolycurve2
            Dim sOpName As String = ResourceStrings.GetString(571)
            Dim sPolylineAction As String
            Dim dMinLen As Double
            Dim dTolerance As Double
            Dim dXYTolerance As Double
            Dim pgetEditor As IEditor
            Dim iDecimalPlaces As Integer
            Dim pApp2 As IApplication
            Dim pPointCollection As IPointCollection
            Dim lCntr As Integer
            Dim pPoint As IPoint
            Dim bAddressOverlap As Boolean
            Dim featureCount As Integer
            Dim sUniqueVtx As String
            Dim lstVtx As List(Of String) = Nothing
            Dim pPolygon As IPolygon
            Dim pAppRef As AppRef
            Dim pPolyline As IPolyline
            Dim ary(6) As String
            Dim obj As Object
            Dim DensifyPts As Short
            Dim bOpStarted As Boolean = False
            Try
                ' The shared runner is created on first use and reused by later calls.
                If MapSession.GenFunRunner Is Nothing Then
                    MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
                End If

                pgetEditor = EditorAccess.GetEditor()
                ' Polygon layer: the saved priority becomes DensifyPts. Polyline layer: the saved
                ' action chooses bPolyline and the operation name; action 3094 sets bPolyline True
                ' but reuses name 3083, and an unmatched action keeps the defaults, True and name
                ' 571.
                If blnIsPolyline = True Then
                    bPolyline = True
                    DensifyPts = SettingsAccessor.Settings.Priority
                Else
                    sPolylineAction = SettingsAccessor.Settings.Pl_PolylineAction
                    Select Case sPolylineAction
                        Case ResourceStrings.GetString(571)
                            bPolyline = True
                            sOpName = ResourceStrings.GetString(571)
                        Case ResourceStrings.GetString(3083)
                            bPolyline = False
                            sOpName = ResourceStrings.GetString(3083)
                        Case ResourceStrings.GetString(3094)
                            bPolyline = True
                            sOpName = ResourceStrings.GetString(3083)
                        Case Else
                            'do nothing
                    End Select
                End If

                ' The same values OnKeyUp checks: maximum segment length and maximum deviation for
                ' Densify.
                dMinLen = SettingsAccessor.Settings.DenTol1
                dTolerance = SettingsAccessor.Settings.DenTol2
                pApp2 = MapSession.MxApplication
                mapDoc = CType(pApp2.Document, IMxDocument)
                mMap = mapDoc.FocusMap 'do not call parent.pap (you will crash arcmap)
                pEditLayers = CType(pgetEditor, IEditLayers)
                pFLayer = pEditLayers.CurrentLayer
                pFeatureClass = pFLayer.FeatureClass

                ' Within this method the XY tolerance only sets the decimal places used below to
                ' compare vertices; outside the CheckIfOilField case a fixed 1e-15 is used.
                If MapHelpers.CheckIfOilField() Then
                    dXYTolerance = MapHelpers.GetXYTolerance(pFeatureClass)
                Else
                    dXYTolerance = 0.000000000000001
                End If

                iDecimalPlaces = MapHelpers.GetDecimalPlaces(dXYTolerance)
                pGDS = CType(pFLayer, IGeoDataset)
                pSRS = pGDS.SpatialReference

                ' Without a started curve there is nothing to store; Finally still runs.
                If mCommand_LineFeedback Is Nothing Then Exit Sub

                ' On polygon layers the start point is appended so the curve returns to where it
                ' began before it is converted to a polygon.
                If blnIsPolyline = True Then
                    mCommand_LineFeedback.AddPoint(mCommand_FirstPoint)
                End If

                pGeometry = mCommand_LineFeedback.Stop()
                If Not pGeometry Is Nothing Then

                    ' With two or fewer clicks the stopped curve is dropped and no edit operation
                    ' is opened.
                    If mCommand_NumberOfClicks > 2 Then
                        polyCurve = CType(pGeometry, IPolycurve2)

                        pPointCollection = CType(polyCurve, IPointCollection)
                        ' For exactly three vertices each is keyed as X|Y rounded to
                        ' iDecimalPlaces, and Densify runs only if all three keys differ. For
                        ' example with 3 decimal places, vertices at x 1.0001 and x 1.0004 with
                        ' equal y both give 1.000 and the same y text, the list holds 2 entries
                        ' instead of 3, and the curve is left undensified.
                        If pPointCollection.PointCount = 3 Then
                            lstVtx = New List(Of String)

                            For lCntr = 0 To pPointCollection.PointCount - 1
                                pPoint = pPointCollection.Point(lCntr)
                                sUniqueVtx = FormatNumber(pPoint.X, iDecimalPlaces) & "|" & FormatNumber(pPoint.Y, iDecimalPlaces)
                                If Not lstVtx.Contains(sUniqueVtx) Then
                                    lstVtx.Add(sUniqueVtx)
                                End If
                            Next

                            If lstVtx.Count = pPointCollection.PointCount Then
                                polyCurve.Densify(dMinLen, dTolerance)
                            Else
                                'do nothing
                            End If
                        Else
                            ' Any other vertex count is densified without the duplicate check.
                            polyCurve.Densify(dMinLen, dTolerance)
                        End If

                        'Build the invalid area from the profile polyline
                        pInvalidArea = New InvalidAreaClass
                        pInvalidArea.Add(polyCurve)

                        ' The curve is tagged with the map's spatial reference and then projected
                        ' into the layer's, so the stored geometry uses the feature class
                        ' coordinates.
                        polyCurve.SpatialReference = mMap.SpatialReference
                        polyCurve.Project(pSRS)
                        If blnIsPolyline = True Then
                            ' For polygon layers the closed curve is turned into a polygon by
                            ' MapHelpers.
                            pMGeometry = MapHelpers.ConvertPolylineToPolygon(CType(polyCurve, IPolyline))
                        Else
                            pMGeometry = polyCurve
                        End If

                        pgetEditor.StartOperation()
                        ' Records the open operation so the Catch can abort it on failure instead
                        ' of leaving it open.
                        bOpStarted = True

                        If blnIsPolyline = True Then
                            pPolygon = CType(pMGeometry, IPolygon)
                            pAppRef = CType(MapSession.MxApplication, AppRef)
                            ' DensifyPts carries the priority saved by the A key.
                            bSuccess = MapSession.GenFunRunner.ET_AddPolygonRun(pFLayer, pPolygon, DensifyPts, pInvalidArea, pAppRef)
                        Else
                            ' The AddressOver setting is passed through to ET_AddPolyline together
                            ' with bPolyline and the operation name chosen above.
                            bAddressOverlap = SettingsAccessor.Settings.AddressOver
                            ' The number of features that the new line meets is counted before
                            ' the line is added and passed to ET_AddPolyline.
                            featureCount = GeoHelper.CountFeatures(pMGeometry, pFeatureClass, pSRS, ResourceStrings.GetString(266)) 'count features the line meets
                            pPolyline = CType(pMGeometry, IPolyline)
                            pAppRef = CType(MapSession.MxApplication, AppRef)
                            ' The operation is stopped below whatever bSuccess holds.
                            bSuccess = MapSession.GenFunRunner.ET_AddPolyline(pFLayer, pPolyline, pInvalidArea, featureCount, bPolyline, sOpName, bAddressOverlap, pAppRef)
                        End If

                        pgetEditor.StopOperation(ResourceStrings.GetString(40602))
                        bOpStarted = False
                        ' After the edit the layer's table is refreshed and every screen cache
                        ' under the invalid area is redrawn on the editor's display.
                        TableRefresher.ET_RefreshTable(pFLayer)

                        pInvalidArea.Display = pgetEditor.Display
                        pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)
                    End If

                End If


            Catch pError As Exception
                ' Only an operation opened above is aborted; errors before StartOperation are just
                ' reported.
                If bOpStarted Then pgetEditor.AbortOperation()
                ary(0) = ResourceStrings.GetString(339)
                ary(1) = Err.Number
                ary(2) = ResourceStrings.GetString(352)
                ary(3) = Err.Description
                ary(4) = ResourceStrings.GetString(357)
                ary(5) = Err.Source
                ary(6) = ResourceStrings.GetString(40629)
                ' The message joins the error number, description and source between resource
                ' strings.
                MsgBox(String.Concat(ary))
            Finally
                ' COM references are released through MapHelpers; the remaining locals are only
                ' set to Nothing.
                obj = mapDoc
                MapHelpers.ETReleaseObject(obj)
                obj = mMap
                MapHelpers.ETReleaseObject(obj)
                obj = pFCur
                MapHelpers.ETReleaseObject(obj)
                obj = pFeatBuf
                MapHelpers.ETReleaseObject(obj)
                pEditLayers = Nothing
                pFLayer = Nothing
                pGDS = Nothing
                pSRS = Nothing
                pFeatureClass = Nothing

                ' Clearing the feedback lets the next OnMouseDown start a new curve, whether the
                ' add succeeded, failed or was skipped.
                mCommand_LineFeedback = Nothing
            End Try
        End Sub

#End Region

    End Class

End Namespace
