' An ArcMap editor tool for sketching a snapped line and, on double-click, saving it to the
' current edit layer. For a polyline layer it adds the line as a new feature; for a polygon layer
' it either buffers the line into a new polygon or uses the line to split polygons, depending on a
' saved setting. OnClick caches the view, display transformation and screen display that the mouse
' handlers rely on, so it must run before mouse input. OnMouseMove snaps the cursor and stretches
' the sketch line, and OnMouseDown adds the snapped point as a vertex. Double-click calls draw,
' which does the edit and clears the sketch. Editor events re-evaluate whether the tool is enabled
' and whether the layer holds polygons, and pressing A opens a dialog that changes the saved
' action.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports Support

Namespace EvdaTo
''' <summary>
''' The ComClass attribute and ProgId expose the tool to COM so ArcMap can create it; the three
''' constants below supply its class, interface and events identities.
''' </summary>
<ComClass(ETDrawPolyline.ClassId, ETDrawPolyline.InterfaceId, ETDrawPolyline.EventsId), _
 System.Runtime.InteropServices.ProgIdAttribute("RenveTia10.ETDrawPolyline")> _
Public NotInheritable Class ETDrawPolyline
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "Class GUIDs"
    Public Const ClassId As String = "8001bf93-f222-4822-95c2-4bac5048eb12"
    Public Const InterfaceId As String = "91501863-ee72-4c5c-a43c-b5f29b38bc8b"
    Public Const EventsId As String = "95ed4129-6f59-4e7f-8553-63e67026fc53"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration and adds the tool's GUID to the MxCommands component category,
    ''' so ArcMap lists it among its commands.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    ''' <summary>
    ''' Mirrors RegisterFunction and removes the category entry when the assembly is unregistered.
    ''' </summary>
    <System.Runtime.InteropServices.ComUnregisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The key is built by formatting the type's GUID into a resource format string;
        ' unregistration builds it the same way, so the same entry is removed.
        Dim sKey As String = _
            String.Format(ResourceStrings.GetString(1), registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(sKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = _
            String.Format(ResourceStrings.GetString(1), registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(sKey)

    End Sub

#End Region
#End Region

#Region "Class Instanace"
    ''' <summary>
    ''' The editor object, reached through several interfaces: m_pEditorEvents and
    ''' m_pSnapEnvironment are assigned from it in OnCreate.
    ''' </summary>
    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor
    ''' <summary>
    ''' Declared WithEvents so checkEnabled and checkEnabled2 receive OnStartEditing and
    ''' OnCurrentLayerChanged once OnCreate assigns it.
    ''' </summary>
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    ''' <summary>
    ''' Assigned to the focus map in OnClick; that assignment is what hooks
    ''' ActiveViewEvents_AfterDraw.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map
    ''' <summary>
    ''' Backing value returned by Enabled. It is set by OnCreate (only if an edit session is already
    ''' running) and by the two editor event handlers.
    ''' </summary>
    Private m_bEnabled As Boolean
    Private m_drawStatus As String
    Private m_pActiveView As ESRI.ArcGIS.Carto.IActiveView
    Private m_pDisplayTrans As ESRI.ArcGIS.Display.IDisplayTransformation
    Private m_pScreenDisplay As ESRI.ArcGIS.Display.IScreenDisplay
    ''' <summary>
    ''' Last mouse position in screen pixels, stored by OnMouseMove so OnKeyUp can place its dialog
    ''' near the cursor.
    ''' </summary>
    Private m_mouseX As Integer
    Private m_mouseY As Integer
    Private m_bBusy As Boolean
    Private m_pLineFeedback As ESRI.ArcGIS.Display.INewLineFeedback
    Private m_pStartPoint As ESRI.ArcGIS.Geometry.IPoint
    Private m_pStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar
    Private m_pEnvelope As ESRI.ArcGIS.Geometry.IEnvelope
    ''' <summary>
    ''' Number of vertices in the current sketch; draw creates nothing unless it is at least 2.
    ''' </summary>
    Private m_pointCount As Long
    Private m_pSnapEnvironment As ESRI.ArcGIS.Editor.ISnapEnvironment
    ''' <summary>
    ''' Latest snapped map point. It is created in OnCreate so Refresh has a point before the mouse
    ''' moves, is replaced on every mouse move, and is the vertex OnMouseDown adds.
    ''' </summary>
    Private m_pCurrentPoint As ESRI.ArcGIS.Geometry.IPoint
    ''' <summary>
    ''' Tracks whether the snap agent is drawn on screen, so OnMouseMove knows it must erase it
    ''' before drawing it again.
    ''' </summary>
    Private m_bAgentShown As Boolean
    ''' <summary>
    ''' True when the current edit layer holds polygons; it selects the polygon or polyline path in
    ''' OnKeyUp and draw. Other shape types leave the previous value in place.
    ''' </summary>
    Private m_bPolygonLayer As Boolean
    ''' <summary>
    ''' Shared list of weak references to every constructed instance; weak references let instances
    ''' be collected, and SyncLock guards concurrent construction.
    ''' </summary>
    Shared m_instances As New System.Collections.Generic.List(Of WeakReference)

    Public Sub New()
        MyBase.New()
        SyncLock m_instances
            m_instances.Add(New WeakReference(Me))
        End SyncLock
        ' Caption, tooltip, category and name all come from the resource string table.
        m_category = ResourceStrings.GetString(71)
        m_caption = ResourceStrings.GetString(40198)
        m_message = ResourceStrings.GetString(40408)
        m_toolTip = ResourceStrings.GetString(40443)
        m_name = ResourceStrings.GetString(40573)
        m_helpID = 1012
        m_helpFile = MapSession.HelpFilePath
        m_bitmap = ImageResources.drawPl2
        ' If the cursor image cannot be loaded, the error is swallowed and m_cursor stays unset.
        Try
            Dim stream As System.IO.MemoryStream = New System.IO.MemoryStream(ImageResources.CROSS02)
            m_cursor = New System.Windows.Forms.Cursor(stream)
        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region "Coclass Interface"
#End Region

#Region "Overridden Class Methods"

    ''' <summary>
    ''' Occurs when this tool is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' Only an ArcMap hook sets up the tool. Enablement is computed here only when editing is
        ' already active; otherwise it waits for the OnStartEditing event.
        Try
            'Disable if it is not ArcMap
            If (hook Is Nothing) = False Then
                If (TypeOf hook Is IMxApplication) Then
                    MapSession.MxApplication = CType(hook, IMxApplication)
                    m_pEditor = EditorAccess.GetEditor()
                    m_pEditorEvents = CType(m_pEditor, ESRI.ArcGIS.Editor.Editor)
                    ' Or, not OrElse, so both layer checks always run.
                    If m_pEditor.EditState = esriEditState.esriStateEditing Then m_bEnabled = GeoHelper.CheckEditLayer(ResourceStrings.GetString(3078)) Or GeoHelper.CheckEditLayerEx(ResourceStrings.GetString(2053), False, False)
                    m_pCurrentPoint = New ESRI.ArcGIS.Geometry.Point
                    ' The editor object also serves as the snap environment used by OnMouseMove.
                    m_pSnapEnvironment = m_pEditor
                Else
                    m_enabled = False
                End If

            End If


        Catch ex As Exception
            ' Err.Description carries the message of the exception just caught.
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(71))
        End Try
    End Sub

    ''' <summary>
    ''' Occurs when this tool is de-activated
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Allows Popup menu to show when right-clicked outside edit session</remarks>
    Public Overrides Function Deactivate() As Boolean
        ' Stopping and dropping the feedback discards an unfinished sketch, so the next
        ' OnMouseDown after reactivation starts a new line; returning True lets the tool
        ' deactivate.
        If Not m_pLineFeedback Is Nothing Then m_pLineFeedback.Stop()
        m_pLineFeedback = Nothing
        m_pointCount = 0
        Return True

    End Function

    ''' <summary>
    ''' Occurs when a context-menu item is selected.
    ''' </summary>
    ''' <param name="X">Screen X coordinate of menu selection</param>
    ''' <param name="Y">Screen Y coordinate of menu selection</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        'We need a shortcutmenu when right clicking this tool.
        Return True
    End Function

    ''' <summary>
    ''' Reads m_bEnabled, so only the editor handlers and OnCreate control availability.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bEnabled
        End Get
    End Property

    ''' <summary>
    ''' On start of editing, recomputes enablement and the layer shape type. If the current layer or
    ''' its feature class cannot be read, the Catch disables the tool.
    ''' </summary>
    Private Sub checkEnabled() Handles m_pEditorEvents.OnStartEditing
        Dim pEdLayers As IEditLayers
        Dim pFC As IFeatureClass
        Try
            m_bEnabled = GeoHelper.CheckEditLayer(ResourceStrings.GetString(3078)) Or GeoHelper.CheckEditLayerEx(ResourceStrings.GetString(2053), False, False)
            If m_bEnabled Then
                pEdLayers = m_pEditor
                pFC = pEdLayers.CurrentLayer.FeatureClass
                ' Shape types other than polyline and polygon fall through and leave
                ' m_bPolygonLayer unchanged.
                If pFC.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                    m_bPolygonLayer = False
                ElseIf pFC.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
                    m_bPolygonLayer = True
                End If
            End If
        Catch
            m_bEnabled = False
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546), MsgBoxStyle.OkOnly)
        End Try
    End Sub

    ''' <summary>
    ''' Same checks as checkEnabled for a change of target layer, except that a failure here does
    ''' not force m_bEnabled to False.
    ''' </summary>
    Private Sub checkEnabled2() Handles m_pEditorEvents.OnCurrentLayerChanged
        Dim pEdLayers As IEditLayers
        Dim pFC As IFeatureClass
        Try
            m_bEnabled = GeoHelper.CheckEditLayer(ResourceStrings.GetString(3078)) Or GeoHelper.CheckEditLayerEx(ResourceStrings.GetString(2053), False, False)

            If m_bEnabled Then
                pEdLayers = m_pEditor
                pFC = pEdLayers.CurrentLayer.FeatureClass
                If pFC.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                    m_bPolygonLayer = False
                ElseIf pFC.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
                    m_bPolygonLayer = True
                End If
            End If
        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629), MsgBoxStyle.OkOnly)
        End Try
    End Sub

    ''' <summary>
    ''' When m_drawStatus equals resource string 94, the view is refreshed once more and the status
    ''' moves to string 101. Switching the status stops the refresh that follows from triggering
    ''' another refresh on the next AfterDraw.
    ''' </summary>
    Private Sub ActiveViewEvents_AfterDraw(ByVal Display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw

        Try
            If m_drawStatus = ResourceStrings.GetString(94) Then
                m_pActiveView.Refresh()
                m_drawStatus = ResourceStrings.GetString(101)
            End If
        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698), MsgBoxStyle.OkOnly)
        End Try

    End Sub
    ''' <summary>
    ''' Occurs when this tool is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnClick()
        ' Activating the tool caches the focus map's view, display transformation, screen display
        ' and status bar, and resets the sketch counters.
        Dim pApp As IApplication = CType(MapSession.MxApplication, IApplication)
        Dim pMxDocument As IMxDocument = CType(pApp.Document, IMxDocument)
        Dim pEdLayers As IEditLayers
        Dim pFC As IFeatureClass


        Try
            m_pActiveView = CType(pMxDocument.FocusMap, IActiveView)
            m_pDisplayTrans = m_pActiveView.ScreenDisplay.DisplayTransformation
            ' Each click rebinds the AfterDraw handler to whichever map has focus at that moment.
            m_pActiveViewEvents = CType(pMxDocument.FocusMap, ESRI.ArcGIS.Carto.Map)
            m_pScreenDisplay = m_pActiveView.ScreenDisplay
            m_pStatusBar = pApp.StatusBar
            ' The agent is assumed not drawn, so the first mouse move draws it without trying to
            ' erase it first.
            m_pointCount = 0
            m_bAgentShown = False
            pEdLayers = m_pEditor
            pFC = pEdLayers.CurrentLayer.FeatureClass
            If pFC.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                m_bPolygonLayer = False
            ElseIf pFC.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
                m_bPolygonLayer = True
            End If
        Catch
            'Ignore for now
        Finally
            ' The document reference is released on every path, including when reading the layer
            ' fails and the Catch ignores it.
            MapHelpers.ETReleaseObject(pMxDocument)
        End Try


    End Sub

    ''' <summary>
    ''' Only the A key acts: it opens a choice dialog for the current layer type's action setting,
    ''' placed using the last mouse position.
    ''' </summary>
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim optr As ChoiceWithOptionsDialog
        optr = New ChoiceWithOptionsDialog
        Dim PointsOnScreen As IPoint
        Dim Env As IEnvelope
        Dim modalresult, oldStr As String
        Try
            ' The last mouse pixel is turned into a map point whose envelope, expanded, is passed
            ' to the dialog.
            PointsOnScreen = m_pDisplayTrans.ToMapPoint(m_mouseX, m_mouseY)
            Env = PointsOnScreen.Envelope
            Env.Expand(1.1, 1.1, True)
            If keyCode = CInt(System.Windows.Forms.Keys.A) Then
                If m_bPolygonLayer Then
                    oldStr = SettingsAccessor.Settings.Polyline_To_Polygon
                    modalresult = optr.getModalResult(ResourceStrings.GetString(40198), ResourceStrings.GetString(1178), oldStr, Env, ResourceStrings.GetString(40225))
                    ' An empty result keeps the old setting; Save still runs afterwards.
                    If Len(modalresult) > 0 Then
                        SettingsAccessor.Settings.Polyline_To_Polygon = modalresult
                    End If
                Else
                    oldStr = SettingsAccessor.Settings.Pl_PolylineAction
                    modalresult = optr.getModalResult(ResourceStrings.GetString(1153), ResourceStrings.GetString(1178), oldStr, Env, ResourceStrings.GetString(1205))
                    If Len(modalresult) > 0 Then
                        SettingsAccessor.Settings.Pl_PolylineAction = modalresult
                    End If
                End If
                SettingsAccessor.Settings.Save()
            End If
        Catch
            MsgBox(Err.Description & ResourceStrings.GetString(106), MsgBoxStyle.OkOnly)
        End Try


    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    ''' <summary>
    ''' Any button adds a vertex. The vertex is the snapped m_pCurrentPoint from the last mouse
    ''' move, not the raw X and Y, so vertices land on snap targets.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim pMxDocument As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim Pnt As IPoint
        Try
            Pnt = m_pCurrentPoint
            Pnt = m_pCurrentPoint
            'new polyline
            If m_pLineFeedback Is Nothing Then
                m_pLineFeedback = New ESRI.ArcGIS.Display.NewLineFeedback
                m_pLineFeedback.Display = m_pScreenDisplay
                m_pLineFeedback.Start(Pnt)
                m_pStartPoint = Pnt
                m_pEnvelope = Pnt.Envelope
                m_pointCount = 1
            Else
                m_pLineFeedback.AddPoint(Pnt)
                m_pointCount = m_pointCount + 1
            End If

        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(1275), MsgBoxStyle.OkOnly)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Erases the agent at the old point, snaps the new position, draws the agent there and
    ''' stretches the rubber-band segment to it.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim newPoint As IPoint
        Try
            m_mouseX = X
            m_mouseY = Y
            ' Drawing the agent by inversion means a second call at the same point erases it;
            ' skipping that call when nothing is shown avoids leaving an inverted mark.
            If m_bAgentShown Then
                m_pEditor.InvertAgent(m_pCurrentPoint, 0)
            End If

            m_bAgentShown = True
            m_pCurrentPoint = m_pDisplayTrans.ToMapPoint(X, Y)
            ' SnapPoint adjusts m_pCurrentPoint to a nearby snap target if the snap environment
            ' finds one.
            m_pSnapEnvironment.SnapPoint(m_pCurrentPoint)
            m_pEditor.InvertAgent(m_pCurrentPoint, 0)
            If Not m_pLineFeedback Is Nothing Then
                newPoint = CType(m_pCurrentPoint, ESRI.ArcGIS.Geometry.IPoint)
                m_pLineFeedback.MoveTo(newPoint)

            End If
        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(443), MsgBoxStyle.OkOnly)
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

    ''' <summary>
    ''' Redraws the agent and any sketch onto the given device context after a repaint, then
    ''' re-reads the focus map's view and screen display.
    ''' </summary>
    Public Overrides Sub Refresh(ByVal hDC As Integer)
        Dim pApp As IApplication = CType(MapSession.MxApplication, IApplication)
        Dim pMxDocument As IMxDocument = CType(pApp.Document, IMxDocument)
        Try
            m_pEditor.InvertAgent(m_pCurrentPoint, hDC)
            If Not m_pLineFeedback Is Nothing Then m_pLineFeedback.Refresh(hDC)
            m_pActiveView = CType(pMxDocument.FocusMap, IActiveView)
            m_pScreenDisplay = m_pActiveView.ScreenDisplay
        Catch ex As Exception
        Finally
            MapHelpers.ETReleaseObject(pMxDocument)
        End Try

    End Sub

    ''' <summary>
    ''' A double-click finishes the sketch and performs the edit.
    ''' </summary>
    Public Overrides Sub OnDblClick()

        draw()

    End Sub

#End Region

    ''' <summary>
    ''' Stops the sketch, projects it into the edit layer's spatial reference and applies the edit
    ''' selected by the layer type and settings, inside an editor operation that is aborted on
    ''' failure.
    ''' </summary>
    Private Sub draw()
        Dim pApp As IApplication
        Dim pEditor As IEditor
        Dim pMxDocument As IMxDocument = Nothing
        Dim pMap As IMap = Nothing, pEdLayers As IEditLayers
        Dim pFC As IFeatureClass
        Dim pFLayer As IFeatureLayer
        Dim pGeoDataSet As IGeoDataset
        Dim pGeo1 As IGeometry = Nothing
        Dim pGeo2 As IGeometry
        Dim pFBuf As IFeatureBuffer = Nothing
        Dim pFCursor As IFeatureCursor = Nothing
        Dim pSpaRef As ISpatialReference
        Dim pEndPoint As IPoint
        Dim pInvalidArea As IInvalidArea
        Dim AddressOver As Boolean
        Dim maskingName As String = ResourceStrings.GetString(571)
        Dim Editable As Boolean
        Dim targetStr As String
        Dim DeclinationType As Double

        Dim tpCurve As ESRI.ArcGIS.Geometry.IPolycurve2
        Dim tpTopologicalOperator As ESRI.ArcGIS.Geometry.ITopologicalOperator

        Dim Priority As Short

        Dim bRes As Boolean
        Dim bDone As Boolean
        Dim bOpOpen As Boolean = False

        Try
            ' The shared runtime object is created lazily the first time a sketch is finished.
            If (MapSession.GenFunRunner Is Nothing) Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass()
            End If
            pEditor = EditorAccess.GetEditor()
            bRes = MapHelpers.CheckEditor(pEditor)
            ' For polylines, the action setting maps to two flags. For example, a setting equal to
            ' string 3094 gives AddressOver True with maskingName from string 3083. A setting that
            ' matches no case leaves AddressOver False and maskingName at string 571.
            If m_bPolygonLayer Then
                Priority = SettingsAccessor.Settings.Priority
            Else
                targetStr = SettingsAccessor.Settings.Pl_PolylineAction
                Select Case targetStr
                    Case ResourceStrings.GetString(571)
                        AddressOver = True
                        maskingName = ResourceStrings.GetString(571)
                    Case ResourceStrings.GetString(3083)
                        AddressOver = False
                        maskingName = ResourceStrings.GetString(3083)
                    Case ResourceStrings.GetString(3094)
                        AddressOver = True
                        maskingName = ResourceStrings.GetString(3083)
                End Select
            End If

            pApp = CType(MapSession.MxApplication, IApplication)
            pMxDocument = CType(pApp.Document, IMxDocument)
            pMap = pMxDocument.FocusMap

            pEdLayers = pEditor
            pFLayer = pEdLayers.CurrentLayer
            pFC = pFLayer.FeatureClass
            pGeoDataSet = pFLayer
            pSpaRef = pGeoDataSet.SpatialReference

            ' With no sketch in progress nothing happens, though Finally still releases the held
            ' objects.
            If m_pLineFeedback Is Nothing Then Exit Sub

            pGeo2 = m_pLineFeedback.Stop()

            If pGeo2 Is Nothing = False Then
                ' A sketch of fewer than two vertices makes no edit; Finally still clears
                ' m_pLineFeedback, so the next click starts over.
                If m_pointCount >= 2 Then

                    tpCurve = CType(pGeo2, ESRI.ArcGIS.Geometry.IPolycurve2)
                    pEndPoint = tpCurve.ToPoint
                    ' The end point's envelope is where the buffer distance dialog is placed.
                    m_pEnvelope = pEndPoint.Envelope

                    ' The invalid area is filled before projection, while the curve is still in
                    ' map coordinates, so the later redraw covers the sketched screen area.
                    pInvalidArea = New ESRI.ArcGIS.Carto.InvalidArea
                    pInvalidArea.Add(tpCurve)

                    ' The sketch is in map coordinates. Tagging it with the map's spatial
                    ' reference and then projecting converts it into the layer's coordinates for
                    ' storing and counting.
                    tpCurve.SpatialReference = pMap.SpatialReference
                    tpCurve.Project(pSpaRef)

                    If m_bPolygonLayer Then
                        targetStr = SettingsAccessor.Settings.Polyline_To_Polygon
                        ' Only when the polygon setting equals string 9084 is the line buffered;
                        ' any other value leads to the split branch below.
                        If targetStr = ResourceStrings.GetString(9084) Then
                            Dim Distance As Double
                            Dim pInputBufferDistance As NumericInputForm
                            'Buffer Distance
                            Distance = SettingsAccessor.Settings.Buffer_Distance
                            pInputBufferDistance = New NumericInputForm
                            DeclinationType = pInputBufferDistance.getModalResult(ResourceStrings.GetString(6794), CStr(Distance), ResourceStrings.GetString(6825), False, m_pEnvelope)
                            ' Only a positive distance is accepted and saved. Zero, a negative
                            ' value or a cancelled dialog shows a message and exits without
                            ' editing.
                            If DeclinationType > 0 Then
                                'save Buffer Distance
                                Distance = DeclinationType
                                SettingsAccessor.Settings.Buffer_Distance = Distance
                                SettingsAccessor.Settings.Save()
                            Else
                                MsgBox(ResourceStrings.GetString(6834), MsgBoxStyle.OkOnly)
                                Exit Sub
                            End If


                            tpTopologicalOperator = CType(tpCurve, ESRI.ArcGIS.Geometry.ITopologicalOperator2)
                            ' The buffer distance is in the units of the layer's spatial
                            ' reference, because the curve was projected above.
                            pGeo1 = tpTopologicalOperator.Buffer(Distance)
                        End If
                    Else
                        pGeo1 = tpCurve
                    End If


                    If m_bPolygonLayer Then
                        targetStr = SettingsAccessor.Settings.Polyline_To_Polygon
                        If targetStr = ResourceStrings.GetString(9084) Then
                            'Draw Polygon
                            pEditor.StartOperation()
                            bOpOpen = True
                            bDone = MapSession.GenFunRunner.ET_AddPolygonRun(pFLayer, CType(pGeo1, ESRI.ArcGIS.Geometry.IPolygon), Priority, pInvalidArea, CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.AppRef))
                            pEditor.StopOperation(ResourceStrings.GetString(3117))
                            bOpOpen = False
                        Else
                            ' An invalid line is rejected with a message before any split is
                            ' attempted.
                            If MapHelpers.IsInvalidPolyline(CType(tpCurve, ESRI.ArcGIS.Geometry.IPolyline)) Then
                                MsgBox(ResourceStrings.GetString(40262), MsgBoxStyle.OkOnly)
                                Exit Sub
                            End If
                            Dim DLNum As Integer
                            DLNum = GeoHelper.CountFeatures(tpCurve, pFC, pSpaRef, ResourceStrings.GetString(266))
                            ' The split runs only when CountFeatures returns a positive count for
                            ' the curve in this feature class; with zero, nothing is edited.
                            If DLNum > 0 Then
                                pEditor.StartOperation()
                                bOpOpen = True
                                bDone = MapSession.GenFunRunner.ET_SplitPolygonRun(pFLayer, CType(tpCurve, ESRI.ArcGIS.Geometry.IPolyline), pInvalidArea, CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.AppRef))
                                pEditor.StopOperation(ResourceStrings.GetString(3117))
                                bOpOpen = False
                            End If
                        End If
                    Else
                        'Draw polyline     
                        Editable = SettingsAccessor.Settings.AddressOver
                        Dim DLNum As Integer
                        ' For polylines the count is not a gate; it is passed to ET_AddPolyline
                        ' with the flags chosen at the start.
                        DLNum = GeoHelper.CountFeatures(tpCurve, pFC, pSpaRef, ResourceStrings.GetString(266))
                        pEditor.StartOperation()
                        bOpOpen = True
                        bDone = MapSession.GenFunRunner.ET_AddPolyline(pFLayer, CType(tpCurve, ESRI.ArcGIS.Geometry.IPolyline), pInvalidArea, DLNum, AddressOver, maskingName, Editable, CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.AppRef))
                        pEditor.StopOperation(ResourceStrings.GetString(3117))
                        bOpOpen = False
                    End If


                    ' The attribute table is refreshed and the sketched area invalidated in every
                    ' screen cache, so the edit shows immediately.
                    TableRefresher.ET_RefreshTable(pFLayer)

                    pInvalidArea.Display = pEditor.Display
                    pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)
                End If
            End If
        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(3148), MsgBoxStyle.OkOnly)
            ' Aborting rolls back whatever the operation had changed before the failure.
            If bOpOpen Then pEditor.AbortOperation()
        Finally
            MapHelpers.ETReleaseObject(pMxDocument)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pFCursor)
            MapHelpers.ETReleaseObject(pFBuf)
            pEdLayers = Nothing
            pFLayer = Nothing
            pGeoDataSet = Nothing
            pSpaRef = Nothing
            pFC = Nothing
            ' Clearing the feedback on every exit path makes the next OnMouseDown start a fresh
            ' sketch.
            m_pLineFeedback = Nothing
            tpTopologicalOperator = Nothing
        End Try
    End Sub


End Class
End Namespace
