' Implements an ArcMap editing tool that sketches a polyline from snapped mouse positions and
' stores it in the current edit layer through a shared runner. OnClick caches the focus map's
' display objects and opens the shared attribute form. Each OnMouseMove snaps the pointer, redraws
' the snap agent and drags the rubber-band sketch. Left clicks add vertices at that snapped point,
' while other buttons copy attribute values from a nearby feature into the form's grid. A
' double-click stops the sketch, projects it and passes it with the grid's checked values to the
' runner inside one edit operation. Editor events turn the tool on or off through a configuration
' flag and close the form whenever editing starts, stops or changes layer.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor

Imports Support


Namespace EvdaTo
''' <summary>
''' The ComClass attribute and ProgId expose the tool to COM so ArcMap can create it, and BaseTool
''' supplies the command plumbing whose overrides below receive the click, key and mouse events.
''' </summary>
<ComClass(ETDrawPolylineA.ClassId, ETDrawPolylineA.InterfaceId, ETDrawPolylineA.EventsId), ProgId("RenveTia10.ETDrawPolylineA")> _
Public NotInheritable Class ETDrawPolylineA
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
    ' These   GUIDs   provide   the  COM   identity  for  this   class 
    ' and its   COM interfaces.   If you   change them,   existing 
    ' clients   will  no   longer  be  able   to  access   the  class.
    Public Const ClassId As String = "21b8a576-fdf6-4b19-83d8-ac34f2d76231"
    Public Const InterfaceId As String = "029cb72b-fae5-46b9-a399-f0fc39533bbd"
    Public Const EventsId As String = "6a98e4f2-bf02-4f07-8d45-e0f5f3f315b2"
#End Region


    Private m_pEditor As IEditor
    ''' <summary>
    ''' Declared WithEvents on the concrete Editor class so the handlers below can subscribe to
    ''' start editing, stop editing and layer changes. It is assigned in OnCreate.
    ''' </summary>
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    ''' <summary>
    ''' Assigned in OnClick to the focus map, so AfterDraw handling begins only once the tool has
    ''' been clicked.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map
    ''' <summary>
    ''' Backing value for Enabled. It is set from a configuration flag when editing starts or the
    ''' layer changes, and cleared on stop editing or on a handler error.
    ''' </summary>
    Private m_bEnabled As Boolean
    Private m_curItem As String
    Private m_pActiveView As IActiveView
    Private m_pDisplayTransformation As IDisplayTransformation
    Private m_pScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' Last pointer position in pixels, recorded by OnMouseMove and reused by OnKeyUp to place its
    ''' dialog.
    ''' </summary>
    Private m_Xpos As Integer
    Private m_Ypos As Integer
    Private m_ContextMenu_status As Boolean
    ''' <summary>
    ''' Rubber-band sketch. Nothing means no sketch is in progress. It is created on the first left
    ''' click and cleared after each capture attempt.
    ''' </summary>
    Private m_pNewLineFeedback As INewLineFeedback
    Private m_pPoint As IPoint
    Private pStatusBar As IStatusBar
    Private dump_envelope As IEnvelope
    ''' <summary>
    ''' Number of vertices in the current sketch. A capture stores a feature only when this reaches
    ''' 2.
    ''' </summary>
    Private m_pContextPointCount As Long
    ''' <summary>
    ''' The editor viewed as its snap environment, used to snap each pointer position.
    ''' </summary>
    Private dispanchor As ISnapEnvironment
    ''' <summary>
    ''' Current snapped map point. It is also where the snap agent was last drawn, so inverting it
    ''' again erases that marker.
    ''' </summary>
    Private mPoint As IPoint
    ''' <summary>
    ''' True once the agent has been drawn, so the next move erases the old marker before drawing a
    ''' new one.
    ''' </summary>
    Private started As Boolean

    ''' <summary>
    ''' Fills BaseTool's caption, tooltip, category, message and name from localized resources. If
    ''' the embedded cursor image fails to load, the exception is swallowed and the default cursor
    ''' stays.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        MyBase.m_category = ResourceStrings.GetString(71) 'localizable text
        MyBase.m_caption = ResourceStrings.GetString(3195) 'localizable text
        MyBase.m_message = ResourceStrings.GetString(3244) 'localizable text
        MyBase.m_toolTip = ResourceStrings.GetString(3309) 'localizable text
        MyBase.m_name = ResourceStrings.GetString(3997)
        MyBase.m_helpID = 1041
        MyBase.m_helpFile = MapSession.HelpFilePath

        MyBase.m_bitmap = ImageResources.polyline_att
        Try
            Dim stream As MemoryStream = New MemoryStream(ImageResources.CROSS02)
            m_cursor = New System.Windows.Forms.Cursor(stream)
        Catch ex As Exception
        End Try
    End Sub

    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' Formats resource string 1 with the class GUID to build the category key, and registers it
    ''' with MxCommands so ArcMap lists the tool.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(sKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(sKey)
    End Sub

    ''' <summary>
    ''' Runs when ArcMap hosts the tool. It stores the application in the shared MapSession, fetches
    ''' the editor and hooks its events. If an edit session is already open, the flag is read here,
    ''' because OnStartEditing will not fire for that session.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            'Disable if it is not in ArcMap
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = CType(hook, IMxApplication)
                    m_pEditor = EditorAccess.GetEditor()
                    m_pEditorEvents = CType(m_pEditor, ESRI.ArcGIS.Editor.Editor)

                    If m_pEditor.EditState = esriEditState.esriStateEditing Then
                        m_bEnabled = GeoHelper.GetConfigFlag(ResourceStrings.GetString(3078))
                    End If
                    ' Gives mPoint a starting value so OnMouseDown and Refresh have a point before
                    ' the first mouse move.
                    mPoint = New PointClass
                    dispanchor = CType(m_pEditor, ISnapEnvironment)

                Else
                    MyBase.m_enabled = False
                End If

            End If
        Catch ex As Exception
            ' Errors are reported in a message box and not passed back to the host.
            Dim sReturn As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(71))
        End Try
    End Sub

    ''' <summary>
    ''' Always allows deactivation. Any sketch in m_pNewLineFeedback is kept, and OnClick then keeps
    ''' its vertex count.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        Deactivate = True
    End Function

    ''' <summary>
    ''' Returning True marks the right click as handled, which leaves the right button to the
    ''' attribute pickup in OnMouseDown.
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
    ''' Recomputes Enabled for the new layer. When there is no usable current layer, reading
    ''' CurrentLayer.FeatureClass throws, and the Catch disables the tool. The shared form is then
    ''' closed so the next click rebuilds it for the new layer.
    ''' </summary>
    Private Sub m_pEditorEvents_OnCurrentLayerChanged() Handles m_pEditorEvents.OnCurrentLayerChanged
        Try
            m_bEnabled = GeoHelper.GetConfigFlag(ResourceStrings.GetString(3078))
            Dim pEditLayers As IEditLayers
            Dim pFeatureClass As IFeatureClass
            If m_bEnabled = True Then
                pEditLayers = CType(m_pEditor, IEditLayers)
                pFeatureClass = pEditLayers.CurrentLayer.FeatureClass
            End If
            If MapSession.LayerHandler IsNot Nothing Then
                MapSession.LayerHandler.Close()
                MapSession.LayerHandler = Nothing
            End If
        Catch
            m_bEnabled = False
        End Try
    End Sub

    ''' <summary>
    ''' Works like the layer-change handler, except that an exception here leaves m_bEnabled at the
    ''' value the flag gave it.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Try
            m_bEnabled = GeoHelper.GetConfigFlag(ResourceStrings.GetString(3078))
            Dim pEditLayers As IEditLayers
            Dim pFeatureClass As IFeatureClass
            If m_bEnabled = True Then
                pEditLayers = CType(m_pEditor, IEditLayers)
                pFeatureClass = pEditLayers.CurrentLayer.FeatureClass
            End If
            If MapSession.LayerHandler IsNot Nothing Then
                MapSession.LayerHandler.Close()
                MapSession.LayerHandler = Nothing
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Ending the edit session disables the tool and closes the shared attribute form.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        Try
            m_bEnabled = False
            If MapSession.LayerHandler IsNot Nothing Then
                MapSession.LayerHandler.Close()
                MapSession.LayerHandler = Nothing
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' After each draw of the focus map, a marker equal to resource 94 triggers one extra refresh.
    ''' The marker is then switched to resource 101.
    ''' </summary>
    Private Sub m_pActiveViewEvents_AfterDraw(ByVal display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            If m_curItem = ResourceStrings.GetString(94) Then
                m_pActiveView.Refresh()
                m_curItem = ResourceStrings.GetString(101)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Runs on each activation. pMxDoc is resolved before the Try and released in Finally, while
    ''' the cached view, display, transformation and status bar are kept for the mouse handlers.
    ''' </summary>
    Public Overrides Sub OnClick()

        Dim m_application As IApplication
        m_application = CType(MapSession.MxApplication, IApplication)
        Dim pMxDoc As IMxDocument
        pMxDoc = CType(m_application.Document, IMxDocument)
        Try

            m_pActiveView = CType(pMxDoc.FocusMap, IActiveView)
            m_pDisplayTransformation = m_pActiveView.ScreenDisplay.DisplayTransformation
            m_pActiveViewEvents = CType(pMxDoc.FocusMap, ESRI.ArcGIS.Carto.Map)
            m_pScreenDisplay = m_pActiveView.ScreenDisplay
            pStatusBar = m_application.StatusBar
            ' A new activation starts with no snap marker drawn, and with no sketch points unless
            ' a sketch was kept. A marker from an earlier session must not be erased again.
            If m_pNewLineFeedback Is Nothing Then m_pContextPointCount = 0
            ' Cleared so the first OnMouseMove draws the agent without first inverting a marker
            ' that is not on screen.
            started = False
            ' The form is shared through MapSession, so an open form is reused and not recreated.
            If MapSession.LayerHandler Is Nothing Then
                MapSession.LayerHandler = New DomainAttributeForm
                With MapSession.LayerHandler
                    .AppDisplay = MapSession.MxApplication.Display
                    .MxDocument = pMxDoc
                    .Show()
                End With
            End If
        Catch
        Finally
            MapHelpers.ETReleaseObject(pMxDoc)
        End Try

    End Sub

    ''' <summary>
    ''' Only the A key acts. It opens a choice dialog placed near the last pointer position and
    ''' offers the current polyline action setting. The dialog is disposed in Finally on every key
    ''' release.
    ''' </summary>
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim fnAttMessages As New ChoiceWithOptionsDialog
        Try
            Dim pEnvelope As IEnvelope
            ' Converts the last pixel position to map units and scales the envelope of that point
            ' by 1.1 as a ratio. The result is the placement passed to the dialog.
            Dim m_pPoint As IPoint = m_pDisplayTransformation.ToMapPoint(m_Xpos, m_Ypos)
            pEnvelope = m_pPoint.Envelope
            pEnvelope.Expand(1.1, 1.1, True)

            If keyCode = Keys.A Then
                Dim strModalResult As String
                Dim strAttList As String
                strAttList = SettingsAccessor.Settings.Pl_PolylineAction
                strModalResult = fnAttMessages.getModalResult(ResourceStrings.GetString(1153), ResourceStrings.GetString(1178), strAttList, pEnvelope, ResourceStrings.GetString(1205))
                ' An empty result leaves the stored action unchanged, but the settings are saved
                ' either way.
                If Len(strModalResult) > 0 Then
                    SettingsAccessor.Settings.Pl_PolylineAction = strModalResult
                End If
                SettingsAccessor.Settings.Save()
            End If
        Catch
            Dim sReturn As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.GetString(106), MsgBoxStyle.OkOnly, Nothing)
        Finally
            fnAttMessages.Dispose()
        End Try

    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    ''' <summary>
    ''' X and Y are ignored. The point used is mPoint, the snapped location from the last
    ''' OnMouseMove, so vertices land exactly on the drawn snap agent. Every press first makes sure
    ''' the attribute form is shown, anchored at that point.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim mxdoc As IMxDocument = Nothing
        Dim m_map As IMap = Nothing
        Dim pPoint As IPoint
        Try
            pPoint = mPoint
            pPoint = mPoint
            Call ET_setdrawanchor(pPoint)
            ' Button 1 is the left button. The first left click starts the sketch and sets the
            ' count to 1, and each later click adds a vertex. For example, three clicks give a
            ' count of 3.
            If Button = 1 Then
                If m_pNewLineFeedback Is Nothing Then
                    m_pNewLineFeedback = New NewLineFeedbackClass
                    m_pNewLineFeedback.Display = m_pScreenDisplay
                    m_pNewLineFeedback.Start(pPoint)
                    m_pPoint = pPoint
                    dump_envelope = pPoint.Envelope
                    m_pContextPointCount = 1
                Else
                    m_pNewLineFeedback.AddPoint(pPoint)
                    m_pContextPointCount = m_pContextPointCount + 1
                End If
            Else
                ' Any other button builds a search box around the point. The box is grown by the
                ' document's search tolerance as an absolute amount, because asRatio is False.
                ' Values from a feature of the current layer inside it are then copied into the
                ' form.
                Dim pEnvelope As IEnvelope
                Dim tola As Double
                Dim mApplication As IApplication
                mApplication = CType(MapSession.MxApplication, IApplication)
                mxdoc = CType(mApplication.Document, IMxDocument)
                tola = mxdoc.SearchTolerance
                pEnvelope = pPoint.Envelope
                pEnvelope.Expand(tola, tola, False)
                Dim pEditlayer As IEditLayers
                Dim pFeatureLayer As IFeatureLayer
                Dim pFeatureClass As IFeatureClass
                Dim pDataset As IGeoDataset
                pEditlayer = CType(m_pEditor, IEditLayers)
                pFeatureLayer = pEditlayer.CurrentLayer
                pFeatureClass = pFeatureLayer.FeatureClass
                pDataset = CType(pFeatureClass, IGeoDataset)
                Dim pSpatialReference As ISpatialReference
                pSpatialReference = pDataset.SpatialReference
                Call ET_GetNearestPnts(pEnvelope, pFeatureClass, pSpatialReference, pFeatureClass)
            End If
        Catch
            ' Assembles the error text from resource strings and the Err number, description and
            ' source.
            Dim mystr() As String = {ResourceStrings.GetString(339), CType(Err.Number, String), ResourceStrings.GetString(352), Err.Description, ResourceStrings.GetString(357), Err.Source, ResourceStrings.GetString(1275)}
            Dim sReturn As MsgBoxResult = MsgBox(String.Concat(mystr), MsgBoxStyle.OkOnly, Nothing)
        Finally
            MapHelpers.ETReleaseObject(mxdoc)
        End Try
    End Sub

    ''' <summary>
    ''' InvertAgent draws by inversion, so drawing the same point twice removes it. That is why the
    ''' old mPoint is inverted before it is replaced.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim m_pPoint As IPoint
        Try
            m_Xpos = X
            m_Ypos = Y
            If started Then
                m_pEditor.InvertAgent(mPoint, 0)
            End If
            started = True
            ' Converts pixels to map units. SnapPoint then moves mPoint in place onto a snap
            ' target under the editor's current snapping settings.
            mPoint = m_pDisplayTransformation.ToMapPoint(X, Y)
            dispanchor.SnapPoint(mPoint)
            Call m_pEditor.InvertAgent(mPoint, 0)
            ' The sketch follows the snapped point, so the rubber-band segment ends where the next
            ' click will place its vertex.
            If Not m_pNewLineFeedback Is Nothing Then
                m_pPoint = mPoint
                m_pNewLineFeedback.MoveTo(m_pPoint)
            End If
        Catch ex As Exception
            Dim mystr() As String = {ResourceStrings.GetString(339), CType(Err.Number, String), ResourceStrings.GetString(352), Err.Description, ResourceStrings.GetString(357), Err.Source, ResourceStrings.GetString(443)}
            MsgBox(String.Concat(mystr), MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub


    ''' <summary>
    ''' Called when the view repaints. It redraws the agent and the sketch onto the given device
    ''' context so they survive the repaint, then re-reads the active view in case the focus map
    ''' changed.
    ''' </summary>
    Public Overrides Sub Refresh(ByVal hDC As Integer)
        Dim mApplication As IApplication
        mApplication = CType(MapSession.MxApplication, IApplication)
        Dim mxdoc As IMxDocument
        mxdoc = CType(mApplication.Document, IMxDocument)
        Try
            m_pEditor.InvertAgent(mPoint, hDC)
            If Not m_pNewLineFeedback Is Nothing Then
                m_pNewLineFeedback.Refresh(hDC)
            End If
            m_pActiveView = CType(mxdoc.FocusMap, IActiveView)
            m_pScreenDisplay = m_pActiveView.ScreenDisplay
        Catch ex As Exception
        Finally
            MapHelpers.ETReleaseObject(mxdoc)
        End Try
    End Sub


    ''' <summary>
    ''' A double-click ends the sketch and hands it to ET_CaptureLine.
    ''' </summary>
    Public Overrides Sub OnDblClick()
        ET_CaptureLine()
    End Sub

    ''' <summary>
    ''' Chooses the multipart mode and message tag from the action setting, stops the sketch,
    ''' projects it into the layer's spatial reference, and adds it through the runner. The Finally
    ''' block always clears m_pNewLineFeedback, so the next left click starts a new sketch after a
    ''' success, a failure or a single-vertex sketch.
    ''' </summary>
    Private Sub ET_CaptureLine()
        Dim asMultiParts As Boolean
        Dim bAddResult As Boolean
        Dim nDefNumber As Integer
        Dim pEdLayers As IEditLayers
        Dim m_pFeatureClass As IFeatureClass
        Dim m_p_FeatureLayer As IFeatureLayer
        Dim m_pDataset As IGeoDataset
        Dim m_pLine As IGeometry
        Dim ptempLine As IGeometry
        Dim updLineBuffer As IFeatureBuffer
        Dim updSearchcur As IFeatureCursor
        Dim pSpatialReference As ISpatialReference
        Dim pInvalidArea As ESRI.ArcGIS.Geodatabase.IInvalidArea
        Dim m_pMap As IMap
        Dim m_pmxdoc As IMxDocument = Nothing
        m_pMap = Nothing
        updSearchcur = Nothing
        updLineBuffer = Nothing
        m_pLine = Nothing
        Dim pPolycurve As IPolycurve2
        Dim pTopologicalOperator As ITopologicalOperator
        Dim fnAttMessage As String = ResourceStrings.GetString(571) 'AttMessage.Text Tag
        Dim fnLastLoopIterate As String
        Dim aEditOperation As Boolean
        Dim pEditor As IEditor
        Dim fnCfgFIATT As Boolean
        Dim li_defaultvlaue As Object
        Dim fnLocalErrorMessage As MsgBoxResult
        Dim bOpStarted As Boolean = False

        Try
            ' The runner is created on first use and kept in MapSession for later captures.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass()
            End If
            pEditor = EditorAccess.GetEditor()
            ' Leaves when the helper reports that no edit operation is possible. Exit Sub still
            ' runs Finally, so the sketch reference is dropped too.
            aEditOperation = MapHelpers.ETIsArcGISEditOperation(pEditor)
            If Not aEditOperation Then Exit Sub

            fnLastLoopIterate = SettingsAccessor.Settings.Pl_PolylineAction
            ' Resource 571 selects multipart mode with the 571 tag, 3083 selects single-part mode
            ' with the 3083 tag, and 3094 selects multipart mode with the 3083 tag. Any other
            ' value leaves asMultiParts False and the tag set to 571.
            Select Case fnLastLoopIterate
                Case ResourceStrings.GetString(571)
                    asMultiParts = True
                    fnAttMessage = ResourceStrings.GetString(571) 'Arc.Text Tag
                Case ResourceStrings.GetString(3083)
                    asMultiParts = False
                    fnAttMessage = ResourceStrings.GetString(3083) 'Arc.Text Tag
                Case ResourceStrings.GetString(3094)
                    asMultiParts = True
                    fnAttMessage = ResourceStrings.GetString(3083) 'Arc.Text Tag
            End Select

            Dim mApplication As IApplication
            mApplication = CType(MapSession.MxApplication, IApplication)
            m_pmxdoc = CType(mApplication.Document, IMxDocument)
            m_pMap = m_pmxdoc.FocusMap
            pEdLayers = CType(pEditor, IEditLayers)
            m_p_FeatureLayer = pEdLayers.CurrentLayer
            m_pFeatureClass = m_p_FeatureLayer.FeatureClass
            m_pDataset = CType(m_p_FeatureLayer, IGeoDataset)
            pSpatialReference = m_pDataset.SpatialReference

            If m_pNewLineFeedback Is Nothing Then
                Exit Sub
            Else
                ' Stop ends the rubber band and returns the geometry that was sketched.
                ptempLine = m_pNewLineFeedback.Stop
                If ptempLine IsNot Nothing Then

                    ' A single click leaves the count at 1, so no feature is written.
                    If m_pContextPointCount >= 2 Then
                        pPolycurve = CType(ptempLine, IPolycurve2)
                        ' The invalid area takes the line before projection, so the later redraw
                        ' covers the screen region where the sketch appeared.
                        pInvalidArea = New ESRI.ArcGIS.Carto.InvalidAreaClass
                        pInvalidArea.Add(pPolycurve)
                        ' The sketch was built in map coordinates. Tagging it with the map's
                        ' spatial reference and projecting it converts it into the layer's spatial
                        ' reference.
                        pPolycurve.SpatialReference = m_pMap.SpatialReference
                        pPolycurve.Project(pSpatialReference)
                        m_pLine = pPolycurve

                        fnCfgFIATT = SettingsAccessor.Settings.AddressOver
                        ' GeoHelper counts existing features for the line, and the runner receives
                        ' that count as nDefNumber.
                        nDefNumber = GeoHelper.CountFeatures(pPolycurve, m_pFeatureClass, pSpatialReference, ResourceStrings.GetString(266))
                        li_defaultvlaue = GetETCreateArcDefaultValues()

                        ' StartOperation and StopOperation wrap the add as one undoable edit.
                        ' bOpStarted lets the Catch abort only an operation that is actually open.
                        pEditor.StartOperation()
                        bOpStarted = True
                        bAddResult = MapSession.GenFunRunner.ET_AddPolylineA(m_p_FeatureLayer, CType(pPolycurve, IPolyline), pInvalidArea, nDefNumber, asMultiParts, fnAttMessage, fnCfgFIATT, li_defaultvlaue, True, CType(MapSession.MxApplication, AppRef))
                        pEditor.StopOperation(ResourceStrings.GetString(3117))
                        bOpStarted = False
                        ' The table refresh and invalidation come after StopOperation, so views
                        ' show the stored feature.
                        TableRefresher.ET_RefreshTable(m_p_FeatureLayer)
                        pInvalidArea.Display = pEditor.Display
                        pInvalidArea.Invalidate(CShort(esriScreenCache.esriAllScreenCaches))

                    End If
                End If
            End If
        Catch
            If bOpStarted Then pEditor.AbortOperation()
            Dim mystr() As String = {ResourceStrings.GetString(339), CType(Err.Number, String), ResourceStrings.GetString(352), Err.Description, ResourceStrings.GetString(357), Err.Source, ResourceStrings.GetString(3148)}
            fnLocalErrorMessage = MsgBox(String.Concat(mystr), MsgBoxStyle.OkOnly, Nothing)
        Finally
            MapHelpers.ETReleaseObject(m_pmxdoc)
            MapHelpers.ETReleaseObject(m_pMap)
            MapHelpers.ETReleaseObject(updSearchcur)
            MapHelpers.ETReleaseObject(updLineBuffer)
            pEdLayers = Nothing
            m_p_FeatureLayer = Nothing
            m_pDataset = Nothing
            pSpatialReference = Nothing
            m_pFeatureClass = Nothing
            m_pNewLineFeedback = Nothing
            pTopologicalOperator = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Shows the shared attribute form anchored at the point when the form does not exist or is
    ''' hidden. A visible form is left alone, so its anchor does not move on later clicks.
    ''' </summary>
    Private Sub ET_setdrawanchor(ByVal pp As ESRI.ArcGIS.Geometry.IPoint)
        Dim bShow As Boolean
        Dim m_application As IApplication
        m_application = CType(MapSession.MxApplication, IApplication)
        Dim pMxDoc As IMxDocument
        pMxDoc = CType(m_application.Document, IMxDocument)
        Try

            If MapSession.LayerHandler Is Nothing Then
                MapSession.LayerHandler = New DomainAttributeForm
                bShow = True
            ElseIf MapSession.LayerHandler.Visible Then
                bShow = False
            Else
                bShow = True
            End If
            If bShow Then
                With MapSession.LayerHandler
                    .MxDocument = pMxDoc
                    .AppDisplay = MapSession.MxApplication.Display
                    .AnchorPoint = pp
                    .Show()
                End With
            End If
        Catch
            ' pMxDoc is released only when an exception occurs.
            MapHelpers.ETReleaseObject(pMxDoc)
        End Try

    End Sub

    ''' <summary>
    ''' Uses only the first feature from the cursor, even when several lie in the box. For each grid
    ''' row, column 0 names a field, column 1 is a checkbox and column 2 receives the value. Rows
    ''' naming fields the feature lacks are skipped, and all errors are ignored.
    ''' </summary>
    Private Sub ET_GetNearestPnts(ByVal mEnvelope As ESRI.ArcGIS.Geometry.IEnvelope, ByVal pInFCls As IFeatureClass, ByVal pInSR As ISpatialReference, ByVal m_pFeatureClass As IFeatureClass)
        Try
            Dim pCheckItems As Boolean
            Dim pCheckCells As DataGridViewCheckBoxCell
            Dim updFIDPos As Integer
            Dim updRowBuffer As IFeature
            Dim pSearchCursor As IFeatureCursor = GeoHelper.GetFeatureCursor(mEnvelope, pInFCls, pInSR, ResourceStrings.GetString(266), ResourceStrings.GetString(474))
            updRowBuffer = pSearchCursor.NextFeature()
            Dim Attcomer As String
            Dim pCheckoutAttValue As String
            Dim lineidx As Integer
            If Not ((updRowBuffer Is Nothing)) Then
                ' RefreshEdit commits any pending cell edit, so the checkbox states read below are
                ' current.
                MapSession.LayerHandler.PFlexGridAtt.RefreshEdit()
                For lineidx = 0 To MapSession.LayerHandler.PFlexGridAtt.RowCount - 1
                    Attcomer = MapSession.LayerHandler.PFlexGridAtt.Rows(lineidx).Cells(0).Value.ToString
                    updFIDPos = updRowBuffer.Fields.FindField(Attcomer)
                    If updFIDPos <> -1 Then

                        pCheckCells = CType(MapSession.LayerHandler.PFlexGridAtt.Rows(lineidx).Cells(1), DataGridViewCheckBoxCell)
                        pCheckItems = CType(pCheckCells.Value, Boolean)
                        If pCheckItems = True Then
                            ' A null field gets resource 487 in place of its text. Any other value
                            ' is trimmed before it is shown.
                            pCheckoutAttValue = updRowBuffer.Value(updFIDPos).ToString
                            If Not updRowBuffer.Value(updFIDPos) Is DBNull.Value Then
                                MapSession.LayerHandler.PFlexGridAtt.Rows(lineidx).Cells(2).Value = Trim(pCheckoutAttValue)
                            Else
                                MapSession.LayerHandler.PFlexGridAtt.Rows(lineidx).Cells(2).Value = ResourceStrings.GetString(487)
                            End If
                        Else
                            ' Unchecked rows are cleared, so only checked fields show picked
                            ' values.
                            MapSession.LayerHandler.PFlexGridAtt.Rows(lineidx).Cells(2).Value = ""
                        End If
                    End If
                Next
                Dim pUpdateRes As Boolean
                pUpdateRes = MapSession.LayerHandler.PFlexGridAtt.RefreshEdit

            End If

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Builds a map from field name to value using grid rows that are checked and have a
    ''' non-Nothing value. When a field name repeats, the first row wins. After an error, a message
    ''' is shown and Nothing is returned.
    ''' </summary>
    Private Function GetETCreateArcDefaultValues() As Object
        Dim pCheckCells As DataGridViewCheckBoxCell

        Try
            ' Creates a late-bound object from a resource ProgID. It is used as a key-value map
            ' through ContainsKey and Add.
            GetETCreateArcDefaultValues = CreateObject(ResourceStrings.GetString(517), "")
            MapSession.LayerHandler.PFlexGridAtt.RefreshEdit()

            For i As Integer = 0 To MapSession.LayerHandler.PFlexGridAtt.RowCount - 1
                pCheckCells = CType(MapSession.LayerHandler.PFlexGridAtt.Rows(i).Cells(1), DataGridViewCheckBoxCell)
                If CType(pCheckCells.Value, Boolean) = True Then
                    If MapSession.LayerHandler.PFlexGridAtt.Rows(i).Cells(2).Value IsNot Nothing Then
                        Dim m_pCreateArcFields As String = MapSession.LayerHandler.PFlexGridAtt.Rows(i).Cells(0).Value.ToString
                        Dim m_pCreateArcValues As String = MapSession.LayerHandler.PFlexGridAtt.Rows(i).Cells(2).Value.ToString
                        If Not GetETCreateArcDefaultValues.ContainsKey(m_pCreateArcFields) Then
                            Call GetETCreateArcDefaultValues.Add(m_pCreateArcFields, m_pCreateArcValues)
                        End If

                    End If
                End If
            Next
        Catch
            Dim sReturn As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly, Nothing)
            GetETCreateArcDefaultValues = Nothing
        End Try
    End Function

End Class
End Namespace
