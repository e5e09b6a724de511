' An ArcGIS editor tool that lets the user sketch a polygon on the focus map with snapping, then
' hands the finished shape to the GenFunRunner: it is added to the current layer if that layer
' holds polygons, or processed against it if the layer holds polylines. OnCreate caches the editor
' and its snap environment, and OnClick caches the view, the display transformation and the
' current layer's shape type. Mouse moves snap the cursor point and draw the agent, mouse downs
' start or extend the feedback, and a double-click runs FinishSketch inside one edit operation.
' OnClick must run before the mouse and key handlers, because they rely on m_pDisplayTrans, which
' only OnClick sets. Pressing A edits the saved setting that FinishSketch later reads, and the
' editor events keep the enabled flag and layer type current.
Imports System.Runtime.InteropServices
Imports System.IO
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports GenFunRuntime
Imports Support

Namespace EvdaTo
    ''' <summary>
    ''' Exposes the tool as a COM class under the given ProgId, using the three GUID constants below
    ''' as its class, interface and events identities.
    ''' </summary>
    <ComClass(ETDrawPolygon.ClassId, ETDrawPolygon.InterfaceId, ETDrawPolygon.EventsId), ProgId("RenveTia10.ETDrawPolygon")> _
    Public NotInheritable Class ETDrawPolygon
        Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
        ''' <summary>
        ''' These identities are what COM registration records, so changing them registers the tool
        ''' as a different class.
        ''' </summary>
        Public Const ClassId As String = "6d299a7d-21a6-4f10-8c39-f4ed0cf78429"
        Public Const InterfaceId As String = "a6bbaeaf-0a53-41d7-a268-99acf8f09463"
        Public Const EventsId As String = "c8cee717-b6b5-49b6-b13e-0298d4d11a8d"
#End Region

#Region " COM Registration Function(s) "
        ''' <summary>
        ''' Run during COM registration of the assembly. ComVisible(False) keeps this helper off the
        ''' tool's COM interface.
        ''' </summary>
        <ComRegisterFunction(), ComVisibleAttribute(False)> _
        Public Shared Sub RegisterFunction(ByVal registerType As Type)
            ArcGISCategoryRegistration(registerType)
        End Sub

        <ComUnregisterFunction(), ComVisibleAttribute(False)> _
        Public Shared Sub UnregisterFunction(ByVal registerType As Type)
            ArcGISCategoryUnregistration(registerType)
        End Sub

        ''' <summary>
        ''' The category key is a resource format string with the type's GUID filled in.
        ''' MxCommands.Register then lists the class among the ArcMap commands.
        ''' </summary>
        Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
            Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
            MxCommands.Register(regKey)
        End Sub

        ''' <summary>
        ''' Builds the key the same way as registration, so exactly the entry that was added is
        ''' removed.
        ''' </summary>
        Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
            Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
            MxCommands.Unregister(regKey)
        End Sub
#End Region


        ''' <summary>
        ''' Fills the BaseTool fields that ArcMap reads for the tool's caption, tooltip, category,
        ''' help and image. All text comes from the resource table.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            m_category = ResourceStrings.GetString(71)
            m_caption = ResourceStrings.GetString(40013)            'localizable text 
            m_message = ResourceStrings.GetString(40038)        'localizable text
            m_toolTip = ResourceStrings.GetString(40071)         'localizable text 
            m_name = ResourceStrings.GetString(36982)
            m_helpID = 1013 ' set to the context id in the help file
            m_helpFile = MapSession.HelpFilePath

            m_bitmap = ImageResources.draw_polygon1
            ' If the cursor resource cannot be loaded, the exception is swallowed and m_cursor
            ' stays unset.
            Try
                Dim memoryStream As New MemoryStream(ImageResources.CROSS02)
                Me.m_cursor = New System.Windows.Forms.Cursor(memoryStream)
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Only an IMxApplication hook sets up editor state. Any other hook returns before
        ''' m_pEditor, m_pSnapEnv or m_pCurrentPoint are assigned.
        ''' </summary>
        Public Overrides Sub OnCreate(ByVal hook As Object)
            Try
                If Not hook Is Nothing Then
                    If TypeOf hook Is IMxApplication Then
                        MapSession.MxApplication = hook
                        m_pEditor = EditorAccess.GetEditor()
                        ' Assigning the same editor to the WithEvents field is what wires
                        ' UpdateToolState and UpdateLayerType to the editor's events.
                        m_pEditorEvents = m_pEditor
                        ' The enabled flag is computed here only when an edit session is already
                        ' running. Otherwise it stays False until OnStartEditing fires
                        ' UpdateToolState.
                        If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                            m_bEnabled = GeoHelper.CheckExtension(ResourceStrings.GetString(3078)) Or GeoHelper.CheckLicense(ResourceStrings.GetString(2053), False, False)
                        End If

                        ' Gives Refresh and the first InvertAgent call a point object before any
                        ' mouse move has replaced it.
                        m_pCurrentPoint = New ESRI.ArcGIS.Geometry.PointClass
                        ' The editor object also serves as the snap environment that OnMouseMove
                        ' uses.
                        m_pSnapEnv = m_pEditor
                    Else
                        m_enabled = False
                        Exit Sub
                    End If
                End If

            Catch ex As Exception
                Dim msg As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(71))
                Exit Sub
            End Try
        End Sub

#Region " Overriden Class Methods "

        ''' <summary>
        ''' Always lets ArcMap switch to another tool. Any feedback in progress is left in
        ''' m_pPolygonFeedback.
        ''' </summary>
        Public Overloads Overrides Function Deactivate() As Boolean
            Return True

        End Function

        ''' <summary>
        ''' Returning True reports the right-click as handled by the tool.
        ''' </summary>
        Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
            Return True
        End Function

        Public Overrides ReadOnly Property Enabled() As Boolean
            Get
                Return m_bEnabled
            End Get
        End Property

#End Region
        ''' <summary>
        ''' Fires when editing starts. The tool is enabled if either the extension check or the
        ''' license check passes, and only then is the current layer's shape type read. A layer that
        ''' is neither polyline nor polygon leaves m_bIsPolygonLayer at its previous value. Any
        ''' failure, such as having no current layer, disables the tool and reports the error.
        ''' </summary>
        Private Sub UpdateToolState() Handles m_pEditorEvents.OnStartEditing
            Try
                m_bEnabled = GeoHelper.CheckExtension(ResourceStrings.GetString(3078)) Or GeoHelper.CheckLicense(ResourceStrings.GetString(2053), False, False)
                If m_bEnabled Then
                    Dim pEdLayer As IEditLayers = m_pEditor
                    Dim pFeatureClass As IFeatureClass = pEdLayer.CurrentLayer.FeatureClass
                    If pFeatureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                        m_bIsPolygonLayer = False
                    ElseIf pFeatureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
                        m_bIsPolygonLayer = True
                    End If
                End If
            Catch
                m_bEnabled = False
                MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546))
                Exit Sub
            End Try
        End Sub

        ''' <summary>
        ''' Same check as UpdateToolState, run when the edit target layer changes. Unlike there, a
        ''' failure here reports the error but does not reset m_bEnabled.
        ''' </summary>
        Private Sub UpdateLayerType() Handles m_pEditorEvents.OnCurrentLayerChanged
            Try
                m_bEnabled = GeoHelper.CheckExtension(ResourceStrings.GetString(3078)) Or GeoHelper.CheckLicense(ResourceStrings.GetString(2053), False, False)
                If m_bEnabled Then
                    Dim pEdLayer As IEditLayers = m_pEditor
                    Dim pFeatureClass As IFeatureClass = pEdLayer.CurrentLayer.FeatureClass
                    If pFeatureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                        m_bIsPolygonLayer = False
                    ElseIf pFeatureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
                        m_bIsPolygonLayer = True
                    End If
                End If
            Catch
                MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629))
                Exit Sub
            End Try
        End Sub

        ''' <summary>
        ''' When the draw state equals the first marker string, forces one more refresh and then
        ''' sets the state to the second marker, so the next AfterDraw does not refresh again.
        ''' </summary>
        Private Sub ActiveViewAfterDraw(ByVal display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
            Dim msg As MsgBoxResult

            Try
                If m_sDrawState = ResourceStrings.GetString(94) Then
                    m_pActiveView.Refresh()
                    m_sDrawState = ResourceStrings.GetString(101)
                End If

            Catch ex As Exception
                msg = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698))
                Exit Sub
            End Try
        End Sub

        ''' <summary>
        ''' Runs when the tool is picked. It caches the view objects that the mouse, key and refresh
        ''' handlers use, and resets the per-sketch counters.
        ''' </summary>
        Public Overrides Sub OnClick()
            Dim pApp As IApplication = MapSession.MxApplication
            Dim pDoc As IMxDocument = CType(pApp.Document, IMxDocument)
            Dim pEdLayer As IEditLayers
            Dim pFeatureClass As IFeatureClass
            Try
                m_pActiveView = pDoc.FocusMap
                m_pDisplayTrans = m_pActiveView.ScreenDisplay.DisplayTransformation
                ' Assigning the focus map to the WithEvents field hooks its AfterDraw event to
                ' ActiveViewAfterDraw.
                m_pActiveViewEvents = pDoc.FocusMap
                m_pScreenDisplay = m_pActiveView.ScreenDisplay
                m_pStatusBar = pApp.StatusBar
                m_lPointCount = 0
                ' The agent is drawn by inversion, so this flag stops the first mouse move from
                ' inverting an agent that was never drawn. Inverting it would leave a stray mark
                ' instead.
                m_bAgentShown = False

                pEdLayer = m_pEditor
                ' If there is no current layer this throws, and the Catch exits silently with the
                ' earlier view fields already set.
                pFeatureClass = pEdLayer.CurrentLayer.FeatureClass
                If pFeatureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                    m_bIsPolygonLayer = False
                ElseIf pFeatureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
                    m_bIsPolygonLayer = True
                End If
            Catch
                Exit Sub
            Finally
                MapHelpers.ETReleaseObject(pDoc)
            End Try
        End Sub

        ''' <summary>
        ''' Only the A key acts. It opens a choice dialog for the setting that applies to the
        ''' current layer type.
        ''' </summary>
        Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
            Dim pDia As ChoiceWithOptionsDialog
            pDia = New ChoiceWithOptionsDialog
            Try
                Dim pPoint As IPoint
                Dim pEnvelope As IEnvelope
                ' m_lMouseX and m_lMouseY hold the last raw screen position recorded by
                ' OnMouseMove. The dialog receives an envelope built around the map point at that
                ' position.
                pPoint = m_pDisplayTrans.ToMapPoint(m_lMouseX, m_lMouseY)
                pEnvelope = pPoint.Envelope
                pEnvelope.Expand(1.1, 1.1, True)
                If keyCode = System.Windows.Forms.Keys.A Then
                    Dim pV As Short
                    Dim sV As String
                    ' For polygon layers the numeric priority is shown as text via PriorityToText
                    ' and converted back with TextToPriority. An empty result leaves the setting
                    ' unchanged.
                    If m_bIsPolygonLayer Then
                        pV = SettingsAccessor.Settings.Priority
                        sV = MapHelpers.PriorityToText(CStr(pV))
                        Dim sRes As String = pDia.getModalResult(ResourceStrings.GetString(2058), ResourceStrings.GetString(2081), sV, pEnvelope, ResourceStrings.GetString(2112))
                        If Len(sRes) > 0 Then
                            pV = CShort(MapHelpers.TextToPriority(sRes))
                            SettingsAccessor.Settings.Priority = pV
                        End If
                    Else
                        ' For polyline layers the action text is stored as chosen. FinishSketch
                        ' later maps it to the address flag and the from/to value.
                        sV = SettingsAccessor.Settings.Pl_PolygonAction
                        Dim sRes2 As String = pDia.getModalResult(ResourceStrings.GetString(36048), ResourceStrings.GetString(1178), sV, pEnvelope, ResourceStrings.GetString(36087))
                        If Len(sRes2) > 0 Then
                            SettingsAccessor.Settings.Pl_PolygonAction = sRes2
                        End If
                    End If

                    ' Settings are saved after any A key press, even when the dialog returned
                    ' nothing.
                    SettingsAccessor.Settings.Save()
                    Exit Sub
                End If

            Catch ex As Exception
                Dim msg As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.GetString(106), MsgBoxStyle.OkOnly)
                Exit Sub
            End Try
        End Sub

        Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
        End Sub

        ''' <summary>
        ''' Uses the snapped m_pCurrentPoint from the last mouse move, not the raw X and Y. The
        ''' first click creates the feedback on the cached screen display and starts it, and each
        ''' later click adds a vertex. For example, three clicks leave m_lPointCount at 3.
        ''' </summary>
        Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
            Dim pDoc As IMxDocument = Nothing
            Dim pMap As IMap = Nothing

            Try
                Dim pPoint As ESRI.ArcGIS.Geometry.IPoint = m_pCurrentPoint
                pPoint = m_pCurrentPoint
                pPoint = m_pCurrentPoint

                If m_pPolygonFeedback Is Nothing Then
                    m_pPolygonFeedback = New NewPolygonFeedback
                    m_pPolygonFeedback.Display = m_pScreenDisplay

                    m_pPolygonFeedback.Start(pPoint)
                    m_lPointCount = 1
                Else
                    m_pPolygonFeedback.AddPoint(pPoint)

                    m_lPointCount = m_lPointCount + 1
                End If

            Catch ex As Exception
                Dim msg As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(1275))
                Exit Sub
            Finally
            End Try
        End Sub

        ''' <summary>
        ''' Records the raw position for OnKeyUp, then moves the snap agent. InvertAgent draws by
        ''' inversion, so calling it again at the old point erases the old agent before the new
        ''' point is snapped and drawn.
        ''' </summary>
        Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

            Dim pPoint As ESRI.ArcGIS.Geometry.IPoint

            Try

                m_lMouseX = X
                m_lMouseY = Y

                If m_bAgentShown = True Then
                    m_pEditor.InvertAgent(m_pCurrentPoint, 0)
                End If
                m_bAgentShown = True

                ' A new point object replaces m_pCurrentPoint on every move. SnapPoint then
                ' adjusts it in place to the nearest snap target.
                m_pCurrentPoint = m_pDisplayTrans.ToMapPoint(X, Y)
                m_pSnapEnv.SnapPoint(m_pCurrentPoint)
                m_pEditor.InvertAgent(m_pCurrentPoint, 0)

                ' The rubber-band edge follows the cursor only once the first click has started
                ' the feedback.
                If Not m_pPolygonFeedback Is Nothing Then
                    pPoint = m_pCurrentPoint
                    m_pPolygonFeedback.MoveTo(pPoint)
                End If

            Catch ex As Exception
                Dim msg As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(443))
                Exit Sub
            End Try
        End Sub

        Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        End Sub

        ''' <summary>
        ''' Redraws the agent and any feedback onto the given device context. It then re-reads the
        ''' focus map's view and screen display so later feedback uses the current map.
        ''' </summary>
        Public Overrides Sub Refresh(ByVal hDC As Integer)
            Dim pApp As IApplication = MapSession.MxApplication
            Dim pDoc As IMxDocument = CType(pApp.Document, IMxDocument)

            Try
                m_pEditor.InvertAgent(m_pCurrentPoint, hDC)

                If Not m_pPolygonFeedback Is Nothing Then
                    m_pPolygonFeedback.Refresh(hDC)
                End If

                m_pActiveView = pDoc.FocusMap
                m_pScreenDisplay = m_pActiveView.ScreenDisplay
            Catch ex As Exception
                Exit Sub
            Finally
                ' Releases the COM reference to the document whether or not drawing succeeded.
                MapHelpers.ETReleaseObject(pDoc)
            End Try
        End Sub

        Public Overrides Sub OnDblClick()
            FinishSketch()
        End Sub

        ''' <summary>
        ''' Ends the sketch: it stops the feedback, projects and simplifies the polygon, and runs
        ''' the layer-specific routine inside one edit operation. It then refreshes the table and
        ''' repaints the sketched area. The Finally block always clears m_pPolygonFeedback, so the
        ''' next click starts a fresh sketch even after an error or an empty result.
        ''' </summary>
        Private Sub FinishSketch()

            Dim bToolStandard As Boolean
            Dim g_pDoc As IMxDocument = Nothing
            Dim pMap As IMap = Nothing
            Dim pEdLayer As IEditLayers
            Dim pFeatureLayer As IFeatureLayer
            Dim pFeatureClass As IFeatureClass
            Dim pGeoData As IGeoDataset
            Dim pSpatial As ISpatialReference
            Dim pInvalidArea As IInvalidArea
            Dim pPolygon As IPolygon
            Dim sFromTo As String = ResourceStrings.GetString(571)
            Dim bOperationOpen As Boolean = False

            Try

                ' The runner is created lazily and shared through MapSession.
                If MapSession.GenFunRunner Is Nothing Then
                    MapSession.GenFunRunner = New TGTEGenFunRun
                End If


                Dim pEditor As IEditor = EditorAccess.GetEditor()
                Dim bStartEdit As Boolean = MapHelpers.StartEditing(pEditor)

                Dim bAddress As Boolean
                Dim bAddressOVer As Boolean
                Dim iPriorityOre As Short
                Dim sFromToOre As String

                If m_bIsPolygonLayer Then
                    iPriorityOre = SettingsAccessor.Settings.Priority
                Else
                    sFromToOre = SettingsAccessor.Settings.Pl_PolygonAction
                    ' Five stored actions are recognized. Two of them map to the 3083 value and
                    ' two to the 8994 value, differing only in bAddress. For example, 3094 gives
                    ' bAddress True with sFromTo 3083. An unrecognized action leaves bAddress
                    ' False and sFromTo at its 571 default.
                    Select Case sFromToOre
                        Case ResourceStrings.GetString(571)
                            bAddress = True
                            sFromTo = ResourceStrings.GetString(571)
                        Case ResourceStrings.GetString(3083)
                            bAddress = False
                            sFromTo = ResourceStrings.GetString(3083)
                        Case ResourceStrings.GetString(3094)
                            bAddress = True
                            sFromTo = ResourceStrings.GetString(3083)
                        Case ResourceStrings.GetString(8994)
                            bAddress = False
                            sFromTo = ResourceStrings.GetString(8994)
                        Case ResourceStrings.GetString(9005)
                            bAddress = True
                            sFromTo = ResourceStrings.GetString(8994)
                    End Select
                End If

                Dim pAppl As IApplication = MapSession.MxApplication
                g_pDoc = pAppl.Document
                pMap = g_pDoc.FocusMap
                pEdLayer = pEditor

                pFeatureLayer = pEdLayer.CurrentLayer
                pFeatureClass = pFeatureLayer.FeatureClass

                pGeoData = pFeatureLayer
                pSpatial = pGeoData.SpatialReference

                ' With no feedback there were no clicks, so nothing is drawn. Exiting still runs
                ' the Finally block.
                If m_pPolygonFeedback Is Nothing Then
                    Exit Sub
                End If

                ' Stop ends the rubber band and returns the sketched polygon in map coordinates.
                ' The invalid area records it before projection, for the repaint at the end.
                pPolygon = m_pPolygonFeedback.Stop

                If Not pPolygon Is Nothing Then
                    pInvalidArea = New InvalidArea
                    pInvalidArea.Add(pPolygon)

                    ' Project polygon to layer coordinate system
                    pPolygon.SpatialReference = pMap.SpatialReference
                    pPolygon.Project(pSpatial)

                    ' Marking the shape as not known-simple makes Simplify actually repair it, for
                    ' example self-crossings or ring orientation from the clicked vertices.
                    Dim pTM As ITopologicalOperator2 = pPolygon
                    pTM.IsKnownSimple = False
                    pTM.Simplify()


                    ' The GeoHelper.CountFeatures result is passed on only in the polyline branch,
                    ' as lNumOfPoint.
                    Dim lNumOfPoint As Integer = GeoHelper.CountFeatures(pPolygon, pFeatureClass, pSpatial, ResourceStrings.GetString(266))
                    ' Wrapping the runner call in one edit operation makes its edits a single undo
                    ' step. bOperationOpen lets the Catch abort only an operation that was
                    ' actually started.
                    pEditor.StartOperation()
                    bOperationOpen = True
                    bAddressOVer = SettingsAccessor.Settings.AddressOver
                    If m_bIsPolygonLayer Then
                        bToolStandard = MapSession.GenFunRunner.ET_AddPolygonRun(pFeatureLayer, pPolygon, iPriorityOre, pInvalidArea, CType(MapSession.MxApplication, AppRef))
                    Else
                        bToolStandard = MapSession.GenFunRunner.ET_PolygonAsPolylineRun(pFeatureLayer, pPolygon, pInvalidArea, lNumOfPoint, bAddress, sFromTo, bAddressOVer, CType(MapSession.MxApplication, AppRef))
                    End If
                    ' The resource string names the operation in the editor's undo list.
                    pEditor.StopOperation(ResourceStrings.GetString(2183))
                    bOperationOpen = False

                    TableRefresher.ET_RefreshTable(pFeatureLayer)

                    ' Repaints every screen cache over the sketched area, so features changed by
                    ' the runner are redrawn.
                    pInvalidArea.Display = pEditor.Display
                    pInvalidArea.Invalidate(CShort(esriScreenCache.esriAllScreenCaches))
                End If

            Catch ex As Exception
                ' Aborting rolls back any partial edits the runner made before it failed.
                If bOperationOpen Then
                    EditorAccess.GetEditor().AbortOperation()
                End If
                Dim msg As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(2212))
                Exit Sub
            Finally
                ' Releases the COM references to the document and map, and drops the feedback so
                ' the sketch state resets.
                MapHelpers.ETReleaseObject(g_pDoc)
                MapHelpers.ETReleaseObject(pMap)
                pEdLayer = Nothing
                pFeatureLayer = Nothing

                pGeoData = Nothing
                pSpatial = Nothing
                pFeatureClass = Nothing


                m_pPolygonFeedback = Nothing
            End Try

        End Sub

#Region " Member Variables "
        Private m_pEditor As ESRI.ArcGIS.Editor.IEditor
        ''' <summary>
        ''' Typed as the Editor class so that WithEvents can bind its start-editing and
        ''' layer-changed events.
        ''' </summary>
        Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
        ''' <summary>
        ''' Typed as the Map class so that WithEvents can bind AfterDraw. OnClick sets it to the
        ''' focus map.
        ''' </summary>
        Private WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map
        Private m_bEnabled As Boolean
        Private m_sDrawState As String
        Private m_pActiveView As IActiveView
        Private m_pDisplayTrans As IDisplayTransformation
        Private m_pScreenDisplay As IScreenDisplay
        Private m_lMouseX As Integer
        Private m_lMouseY As Integer
        Private m_bInUse As Boolean
        ''' <summary>
        ''' Nothing between sketches. OnMouseDown creates it on the first click and FinishSketch
        ''' clears it.
        ''' </summary>
        Private m_pPolygonFeedback As ESRI.ArcGIS.Display.INewPolygonFeedback
        Private m_pStartPoint As ESRI.ArcGIS.Geometry.IPoint
        Private m_pStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar
        Private m_pEnvelope As ESRI.ArcGIS.Geometry.IEnvelope
        ''' <summary>
        ''' The number of vertices clicked in the current sketch, reset by OnClick.
        ''' </summary>
        Private m_lPointCount As Long
        Private m_pSnapEnv As ESRI.ArcGIS.Editor.ISnapEnvironment
        ''' <summary>
        ''' The last snapped cursor position in map coordinates, used as the vertex for each click.
        ''' </summary>
        Private m_pCurrentPoint As ESRI.ArcGIS.Geometry.IPoint
        ''' <summary>
        ''' True once an agent has been drawn at m_pCurrentPoint and needs erasing before the next
        ''' one.
        ''' </summary>
        Private m_bAgentShown As Boolean
        ''' <summary>
        ''' Chooses the runner routine and the A-key dialog. It is True for polygon layers and False
        ''' for polyline layers.
        ''' </summary>
        Private m_bIsPolygonLayer As Boolean

#End Region
    End Class
End Namespace
