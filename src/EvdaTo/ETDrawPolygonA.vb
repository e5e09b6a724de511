' Lets the user sketch a polygon on the active map, with snapping, during an edit session, then
' hands the finished shape to a shared runner that stores it in the current edit layer together
' with attribute values chosen in a shared attribute form. OnClick stores the focus map, its
' display transformation and its screen display, and later mouse and key handlers rely on those
' fields. OnMouseMove turns each screen position into a snapped map point and redraws the snap
' agent there. OnMouseDown either starts or extends the sketch at that point or, for buttons other
' than the left one, copies attributes of the feature under it into the form. OnDblClick finishes
' the sketch, and editor events switch the tool on and off and close the shared form whenever the
' edit state or target layer changes.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.IO
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports System.Drawing.Drawing2D
Imports Support

Namespace EvdaTo
''' <summary>
''' Command that works in ArcMap/Map/PageLayout
''' </summary>
<ComClass(ETDrawPolygonA.ClassId, ETDrawPolygonA.InterfaceId, ETDrawPolygonA.EventsId), ProgId("RenveTia10.ETDrawPolygonA")> _
Public NotInheritable Class ETDrawPolygonA
    Inherits BaseTool

#Region "Class GUIDs"
    ' COM Registration Function(s)
    <ComVisible(False), ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        regKey(registerType)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        unregKey(registerType)
    End Sub

    ''' <summary>
    ''' Formats resource string 1 with the class GUID to build the registration key; unregKey builds
    ''' it the same way, so the two must keep the same format string or unregistering misses the
    ''' key.
    ''' </summary>
    Private Shared Sub regKey(ByVal o As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetString(1), o.GUID)
        MxCommands.Register(sKey)
    End Sub
    Private Shared Sub unregKey(ByVal o As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetString(1), o.GUID)
        MxCommands.Unregister(sKey)
    End Sub

    ''' <summary>
    ''' These constants feed the ComClass attribute, so changing any of them gives the class a new
    ''' COM identity.
    ''' </summary>
    Public Const ClassId As String = "4178f5cf-21c0-4b16-85ff-bda0ef7b10ff"
    Public Const InterfaceId As String = "4a61723e-8d00-4f18-965f-c44d0da8f235"
    Public Const EventsId As String = "67fd128f-26d9-439d-80a5-49269523da58"

#End Region

    ''' <summary>
    ''' Fills the caption, tooltip, category and help fields that BaseTool exposes, all looked up by
    ''' number from the resource table.
    ''' </summary>
    Public Sub New()
        m_category = ResourceStrings.GetString(71)
        m_caption = ResourceStrings.GetString(2257)
        m_message = ResourceStrings.GetString(2304)
        m_toolTip = ResourceStrings.GetString(2367)
        m_name = ResourceStrings.GetString(3049)
        m_helpID = 1042
        m_helpFile = MapSession.HelpFilePath
        m_bitmap = ImageResources.polygon_att

        ' Loading the cursor is wrapped so that unreadable cursor bytes are swallowed, and
        ' m_cursor then stays as BaseTool left it.
        Try
            Dim stream As MemoryStream = New MemoryStream(ImageResources.CROSS02)
            m_cursor = New Cursor(stream)
        Catch ex As Exception
        End Try
    End Sub

    ' Unique Command Members
#Region "Class member variables"
    ''' <summary>
    ''' Editor obtained in OnCreate; it also serves as the snap environment and as the source of the
    ''' edit layers.
    ''' </summary>
    Dim m_pEditor As IEditor
    ''' <summary>
    ''' Declared WithEvents, so assigning the editor object to it wires the OnStartEditing,
    ''' OnCurrentLayerChanged and OnStopEditing handlers below.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' Assigned in OnClick, so AfterDraw only fires once the tool has been clicked; reassigning a
    ''' WithEvents field unhooks the map it held before.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map
    ''' <summary>
    ''' Backing value for Enabled, recalculated by the editor event handlers and by OnCreate.
    ''' </summary>
    Dim m_enable As Boolean
    ''' <summary>
    ''' Compared with resource string 94 in AfterDraw; after one refresh it is switched to string
    ''' 101, so each switch to 94 causes a single refresh.
    ''' </summary>
    Dim m_mouseOption As String
    Dim m_activeView As IActiveView
    Dim m_transform As IDisplayTransformation
    Dim m_screenDisplay As IScreenDisplay
    ''' <summary>
    ''' Last screen pixel position seen by OnMouseMove; OnKeyUp converts it back to a map point to
    ''' place its dialog.
    ''' </summary>
    Dim m_X As Integer
    Dim m_Y As Integer
    Dim m_mouseDown As Boolean
    ''' <summary>
    ''' Rubber-band sketch; Nothing means no sketch is in progress, and drawNewFeature always clears
    ''' it when it ends.
    ''' </summary>
    Dim m_newPolygonFeedback As INewPolygonFeedback
    Dim m_position As IPoint
    Dim m_pStatusBar As IStatusBar
    Dim m_envelope As IEnvelope
    ''' <summary>
    ''' Number of clicked vertices: set to 1 by the starting click and raised by each later click;
    ''' drawNewFeature needs at least 2.
    ''' </summary>
    Dim m_newPolygonFeedBackStep As Long
    Dim m_pSnapEnv As ISnapEnvironment
    ''' <summary>
    ''' Last snapped map point: written by OnMouseMove, used as the vertex by OnMouseDown and
    ''' redrawn as the agent by Refresh.
    ''' </summary>
    Dim m_point As IPoint
    ''' <summary>
    ''' True once an agent has been drawn at m_point, so the next move knows there is an inverted
    ''' mark to erase.
    ''' </summary>
    Dim m_started As Boolean

#End Region

    ''' <summary>
    ''' Stores the application in MapSession for the other handlers and hooks editor events. The
    ''' enabled state is only worked out here when editing is already on; otherwise it stays False
    ''' until OnStartEditing fires.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        'Instantiating the hook
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = DirectCast(hook, IMxApplication)
                    m_pEditor = EditorAccess.GetEditor()
                    m_pEditorEvents = m_pEditor

                    If (m_pEditor.EditState = esriEditState.esriStateEditing) Then
                        m_enable = GeoHelper.getStateCommand(ResourceStrings.GetString(2053), False, False)
                    End If

                    m_point = New PointClass
                    ' The editor object is cast to its snap environment, which OnMouseMove uses to
                    ' snap each point.
                    m_pSnapEnv = m_pEditor

                Else
                    m_enabled = False
                End If
            End If
        Catch ex As Exception
            ' Setup errors are reported with the category string as the message box title.
            MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try
    End Sub
    ''' <summary>
    ''' Always lets the tool be swapped out; the sketch field is not cleared, so an unfinished
    ''' sketch and its vertex count survive to the next OnClick.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        Return True

    End Function
    ''' <summary>
    ''' Returning True reports the right-click as handled by the tool, which keeps the
    ''' non-left-button branch of OnMouseDown free for picking attributes.
    ''' </summary>
    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        Return True
    End Function
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_enable
        End Get
    End Property

#Region "Event handlers from the Editor "
    ''' <summary>
    ''' Reading the current layer's feature class throws when there is no usable current layer, and
    ''' the Catch turns that into a disabled tool. The shared form is closed so it is rebuilt for
    ''' the new session.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Try
            m_enable = GeoHelper.getStateCommand(ResourceStrings.GetString(2053), False, False)
            If m_enable Then
                Dim mapControl As IEditLayers = CType(m_pEditor, IEditLayers)
                Dim pFeatureClass As IFeatureClass = mapControl.CurrentLayer.FeatureClass
            End If
            If Not MapSession.LayerHandler Is Nothing Then
                MapSession.LayerHandler.Close()
                MapSession.LayerHandler = Nothing
            End If
        Catch ex As Exception
            m_enable = False
        End Try
    End Sub

    ''' <summary>
    ''' Same check as OnStartEditing, but here a failure keeps whatever m_enable was already set to.
    ''' Closing the form makes it reload for the newly chosen layer.
    ''' </summary>
    Private Sub m_pEditorEvents_OnCurrentLayerChanged() Handles m_pEditorEvents.OnCurrentLayerChanged
        Try
            m_enable = GeoHelper.getStateCommand(ResourceStrings.GetString(2053), False, False)
            If m_enable Then
                Dim mapControl As IEditLayers = CType(m_pEditor, IEditLayers)
                Dim pFeatureClass As IFeatureClass = mapControl.CurrentLayer.FeatureClass
            End If
            If Not MapSession.LayerHandler Is Nothing Then
                MapSession.LayerHandler.Close()
                MapSession.LayerHandler = Nothing
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Ending the session disables the tool and discards the shared attribute form.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        Try
            m_enable = False
            If Not MapSession.LayerHandler Is Nothing Then
                MapSession.LayerHandler.Close()
                MapSession.LayerHandler = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Event handlers from the ActiveView "
    Private Sub m_pActiveViewEvents_AfterDraw(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            ' Refreshes the view once when the trigger value is set, then moves m_mouseOption off
            ' it so the redraw this causes does not refresh again.
            If m_mouseOption = ResourceStrings.GetString(94) Then
                m_activeView.Refresh()
                m_mouseOption = ResourceStrings.GetString(101)
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Must run before the mouse and key handlers, since they use the transformation and display
    ''' stored here.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pApp As IApplication = CType(MapSession.MxApplication, IApplication)
        Dim m_MxDocument As IMxDocument = pApp.Document

        Try

            'Map and ActiveView

            m_activeView = m_MxDocument.FocusMap
            'Assign Display transformation
            m_transform = m_activeView.ScreenDisplay.DisplayTransformation
            ' Hooks AfterDraw on the focus map that is current now; a later change of focus map is
            ' not followed until the tool is clicked again.
            m_pActiveViewEvents = m_MxDocument.FocusMap
            m_screenDisplay = m_activeView.ScreenDisplay
            m_pStatusBar = pApp.StatusBar

            ' Resetting m_started keeps the first mouse move from erasing an agent that was never
            ' drawn. A kept sketch keeps its count.
            If m_newPolygonFeedback Is Nothing Then m_newPolygonFeedBackStep = 0
            m_started = False

            ' Opens the shared attribute form only when none exists; an existing form, even a
            ' hidden one, is left as it is.
            If MapSession.LayerHandler Is Nothing Then
                MapSession.LayerHandler = New DomainAttributeForm
                With MapSession.LayerHandler
                    .AppDisplay = MapSession.MxApplication.Display
                    .MxDocument = m_MxDocument
                    .Show()
                End With
            End If

        Catch ex As Exception
            'NO MESSAGE
        Finally
            ' Only the document reference is released; the fields keep the map and display taken
            ' from it.
            MapHelpers.ETReleaseObject(m_MxDocument)
        End Try
    End Sub

    ''' <summary>
    ''' Only the A key does anything: it asks for a new priority in a dialog placed at the last
    ''' mouse position. The stored priority is shown through ToSearchString, and the reply is read
    ''' back through ToReplaceString and CShort.
    ''' </summary>
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim fn As New ChoiceWithOptionsDialog
        Try
            Dim pEnvelope As IEnvelope
            Dim pPoint As IPoint
            ' Throws if OnClick has not yet set m_transform; the Catch reports it.
            pPoint = m_transform.ToMapPoint(m_X, m_Y)
            pEnvelope = pPoint.Envelope
            pEnvelope.Expand(1.1, 1.1, True)
            If keyCode = Keys.A Then ' A
                Dim pModalReturn As String
                Dim lPriority As Short
                Dim sPriority As String
                lPriority = SettingsAccessor.Settings.Priority
                sPriority = MapHelpers.ToSearchString(CStr(lPriority))
                pModalReturn = fn.getModalResult(ResourceStrings.GetString(2058), ResourceStrings.GetString(2081), sPriority, pEnvelope, ResourceStrings.GetString(2112))
                ' An empty reply keeps the old priority, but the settings are saved in either
                ' case. A reply that CShort cannot convert ends in the error message.
                If Len(pModalReturn) > 0 Then
                    lPriority = CShort(MapHelpers.ToReplaceString(pModalReturn))
                    SettingsAccessor.Settings.Priority = lPriority
                End If
                SettingsAccessor.Settings.Save()
            End If

        Catch ex As Exception
            MsgBox(Err.Description & ResourceStrings.GetString(106), , Nothing)
        Finally
            fn.Dispose()
        End Try
    End Sub
    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    ''' <summary>
    ''' X and Y are not used; the vertex is m_point, the snapped position from the last OnMouseMove,
    ''' so clicks land where the agent is drawn.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pMxDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Try
            Dim pPoint As IPoint
            Dim dSearchTol As Double
            Dim pApp As IApplication
            Dim pEditLayers As IEditLayers
            Dim pEnvelope As IEnvelope
            Dim pFeatureClass As IFeatureClass
            Dim pFeatureLayer As IFeatureLayer
            Dim pGeoDataset As IGeoDataset
            Dim pSpatialReference As ISpatialReference
            pPoint = m_point
            pPoint = m_point
            ' Shows the form anchored at the point only when it is missing or hidden.
            Me.showMousePointForm(pPoint)
            ' Button 1 is the left button: the first left click starts the sketch and each later
            ' one adds a vertex.
            If Button = 1 Then
                If m_newPolygonFeedback Is Nothing Then
                    m_newPolygonFeedback = New NewPolygonFeedback
                    m_newPolygonFeedback.Display = m_screenDisplay
                    ' Start opens the rubber band at the snapped point; m_position and m_envelope
                    ' record where it began.
                    m_newPolygonFeedback.Start(pPoint)

                    m_position = pPoint
                    m_envelope = pPoint.Envelope
                    m_newPolygonFeedBackStep = 1

                Else
                    m_newPolygonFeedback.AddPoint(pPoint)
                    m_newPolygonFeedBackStep = m_newPolygonFeedBackStep + 1

                End If
            Else
                ' Any other button picks a feature instead of adding a vertex.
                pApp = CType(MapSession.MxApplication, IApplication)
                pMxDoc = pApp.Document
                dSearchTol = pMxDoc.SearchTolerance
                pEnvelope = pPoint.Envelope
                ' Grows the point's empty envelope by the search tolerance on every side; for
                ' example, a tolerance of 5 gives a square 10 units wide centred on the click.
                pEnvelope.Expand(dSearchTol, dSearchTol, False)
                pEditLayers = CType(m_pEditor, IEditLayers)
                pFeatureLayer = CType(pEditLayers.CurrentLayer, IFeatureLayer)
                pFeatureClass = pFeatureLayer.FeatureClass
                pGeoDataset = pFeatureClass
                pSpatialReference = pGeoDataset.SpatialReference
                Form_Show_Selec_Polygon_By_Point(pEnvelope, pFeatureClass, pSpatialReference, pFeatureClass)
            End If

        Catch ex As Exception
            ' The message joins resource fragments with the error number, description and source.
            Dim sMessage As String = ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(1275)

            '/ Display error message.
            Dim response As MsgBoxResult = MsgBox(sMessage)
        Finally
            MapHelpers.ETReleaseObject(pMxDoc)
        End Try

    End Sub
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            'will check mouse movements
            m_X = X
            m_Y = Y

            ' The agent is drawn inverted, so drawing it again at the old point erases it;
            ' m_started prevents an erase before anything was drawn.
            If m_started = True Then
                m_pEditor.InvertAgent(m_point, 0)
            End If
            m_started = True
            'Will calculate the new map position for the mouse cursor
            m_point = m_transform.ToMapPoint(X, Y)

            'Will snap the mouse pointer when the position allows
            Dim bSnapToPoint As Boolean = m_pSnapEnv.SnapPoint(m_point)
            ' Draws the agent at the new snapped point, which the next move or Refresh will invert
            ' again.
            m_pEditor.InvertAgent(m_point, 0)
            ' While a sketch is open, its trailing edge follows the snapped point rather than the
            ' raw cursor.
            If Not m_newPolygonFeedback Is Nothing Then
                Dim pPoint As IPoint = m_point
                m_newPolygonFeedback.MoveTo(pPoint)
            End If

        Catch ex As Exception
            Dim sMessage As String = ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(443)

            '/ Display error message.
            Dim response As MsgBoxResult = MsgBox(sMessage)
        End Try
    End Sub
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

    ''' <summary>
    ''' Repaints the agent and any open sketch into the given device context after a redraw, then
    ''' reads the focus map and its display again.
    ''' </summary>
    Public Overrides Sub Refresh(ByVal hDC As Integer)
        Dim pApp As IApplication = CType(MapSession.MxApplication, IApplication)
        Dim m_MxDocument As IMxDocument = pApp.Document

        Try
            m_pEditor.InvertAgent(m_point, hDC)
            If Not m_newPolygonFeedback Is Nothing Then
                m_newPolygonFeedback.Refresh(hDC)
            End If
            'Map and ActiveView
            m_activeView = m_MxDocument.FocusMap
            m_screenDisplay = m_activeView.ScreenDisplay
        Catch ex As Exception
            'NO MESSAGE
        Finally
            MapHelpers.ETReleaseObject(m_MxDocument)
        End Try
    End Sub

#Region "IpToolControl2 Implementation"
    ''' <summary>
    ''' Finishing the sketch is left entirely to drawNewFeature.
    ''' </summary>
    Public Overrides Sub OnDblClick()
        Me.drawNewFeature()
    End Sub
    ''' <summary>
    ''' Exits quietly when no edit session is on or no sketch is open. Otherwise it stops the
    ''' sketch, projects and simplifies the polygon, and adds it through the shared runner inside
    ''' one edit operation.
    ''' </summary>
    Private Sub drawNewFeature()
        Dim pMxDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pCursor As IFeatureCursor = Nothing
        Dim pBuffer As IFeatureBuffer = Nothing
        Dim lPriority As Short
        Dim pFC As IFeatureClass
        Dim pEditLayers As IEditLayers
        Dim pFeatureLayer As IFeatureLayer
        Dim pGeoDataset As IGeoDataset
        Dim pSpatialReferece As ISpatialReference
        Dim topoOper As ITopologicalOperator2
        Dim bOpStarted As Boolean = False
        Try
            Dim pEditor As IEditor
            Dim pApp As IApplication
            Dim pPolygon As IPolygon
            Dim pInvalidArea As IInvalidArea
            Dim bEditing As Boolean
            Dim lSearchResult As Integer

            ' The runner is created on first use and kept in MapSession for later calls.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If

            pEditor = EditorAccess.GetEditor()
            bEditing = MapHelpers.IsEditing(pEditor)
            If Not bEditing Then Exit Sub

            lPriority = SettingsAccessor.Settings.Priority
            pApp = CType(MapSession.MxApplication, IApplication)
            pMxDoc = pApp.Document
            pMap = pMxDoc.FocusMap

            pEditLayers = CType(pEditor, IEditLayers)
            pFeatureLayer = pEditLayers.CurrentLayer
            pFC = pFeatureLayer.FeatureClass
            pGeoDataset = CType(pFeatureLayer, IGeoDataset)
            pSpatialReferece = pGeoDataset.SpatialReference

            If m_newPolygonFeedback Is Nothing Then Exit Sub

            ' Stop ends the rubber band and returns the sketched polygon in map coordinates.
            pPolygon = m_newPolygonFeedback.Stop
            If Not pPolygon Is Nothing Then
                ' Needs at least two clicks: the starting click plus one added vertex gives 2.
                If m_newPolygonFeedBackStep >= 2 Then

                    ' The redraw area is taken before projecting, so it still matches the sketch
                    ' as drawn on screen.
                    pInvalidArea = New InvalidArea
                    pInvalidArea.Add(pPolygon)

                    ' The sketch comes in the map's spatial reference and is projected into the
                    ' layer's, so it is stored in the layer's coordinates.
                    pPolygon.SpatialReference = pMap.SpatialReference
                    pPolygon.Project(pSpatialReferece)

                    ' Clearing IsKnownSimple makes Simplify really check the polygon and repair
                    ' rings before it is stored.
                    topoOper = pPolygon
                    topoOper.IsKnownSimple = False
                    topoOper.Simplify()

                    lSearchResult = GeoHelper.CountFeatures(pPolygon, pFC, pSpatialReferece, ResourceStrings.GetString(266))

                    ' Collected before the edit operation opens. On failure the helper shows its
                    ' own message and returns Nothing, which is passed on as it is.
                    Dim arrInfo As Object = CreateAndFillArrayFeatureFields()
                    pEditor.StartOperation()
                    ' Marks the open operation so the Catch can abort it rather than leave it
                    ' open.
                    bOpStarted = True
                    Dim bAdded As Boolean = MapSession.GenFunRunner.ET_AddPolygonA(pFeatureLayer, pPolygon, lPriority, pInvalidArea, arrInfo, True, CType(MapSession.MxApplication, AppRef))

                    pEditor.StopOperation(ResourceStrings.GetString(2183))
                    bOpStarted = False
                    TableRefresher.ET_RefreshTable(pFeatureLayer)

                    ' Invalidating all screen caches redraws the sketched area on every layer.
                    pInvalidArea.Display = pEditor.Display
                    ' Every cached layer is redrawn, not just the edited one.
                    pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)
                End If
            End If
        Catch ex As Exception
            ' Aborts only if StartOperation ran, so errors before it do not abort an operation
            ' this method never opened.
            If bOpStarted Then EditorAccess.GetEditor().AbortOperation()
            Dim sMessage As String = ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(2212)

            '/ Display error message.
            Dim response As MsgBoxResult = MsgBox(sMessage)
        Finally
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pCursor)
            MapHelpers.ETReleaseObject(pBuffer)

            pEditLayers = Nothing
            pFeatureLayer = Nothing
            pGeoDataset = Nothing
            pSpatialReferece = Nothing
            pFC = Nothing
            ' Dropping the sketch here, even after an error or too few vertices, makes the next
            ' left click start a new polygon.
            m_newPolygonFeedback = Nothing
            topoOper = Nothing

        End Try
    End Sub
    ''' <summary>
    ''' Treats a hidden form like a missing one: it sets the document, display and anchor and shows
    ''' it. A visible form keeps its earlier anchor.
    ''' </summary>
    Private Sub showMousePointForm(ByVal pPoint As IPoint)
        Dim bFirst As Boolean
        Dim pApp As IApplication = CType(MapSession.MxApplication, IApplication)
        Dim pMxDoc As IMxDocument = pApp.Document

        Try
            If MapSession.LayerHandler Is Nothing Then
                MapSession.LayerHandler = New DomainAttributeForm
                bFirst = True
            Else
                If MapSession.LayerHandler.Visible Then
                    bFirst = False
                Else
                    bFirst = True
                End If
            End If
            If bFirst Then
                With MapSession.LayerHandler
                    .MxDocument = pMxDoc
                    .AppDisplay = MapSession.MxApplication.Display
                    .AnchorPoint = pPoint
                    .Show()
                End With
            End If

        Catch ex As Exception
            MapHelpers.ETReleaseObject(pMxDoc)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the value column of the shared grid from the first feature found in the envelope.
    ''' Column 0 holds field names, column 1 an include checkbox and column 2 the value. Any error,
    ''' for example a missing form, is swallowed.
    ''' </summary>
    Private Sub Form_Show_Selec_Polygon_By_Point(ByVal pInputEnvelope As IEnvelope, ByVal pFeatureClass As IFeatureClass, ByVal pSpatialReference As ISpatialReference, ByVal pFC As IFeatureClass)
        Try

            Dim pFieldName As String
            Dim pFieldValue As String

            Dim i As Integer
            Dim pIndex As Integer

            Dim pCheckbox As DataGridViewCheckBoxCell
            Dim pFeature As IFeature
            Dim lRetVal As Boolean

            ' Only the first feature the cursor returns is used, even if several fall inside the
            ' envelope.
            Dim pCursor As IFeatureCursor = GeoHelper.GetFeatureCursor(pInputEnvelope, pFeatureClass, pSpatialReference, ResourceStrings.GetString(266), ResourceStrings.GetString(474))
            pFeature = pCursor.NextFeature
            If Not pFeature Is Nothing Then
                ' RefreshEdit drops any edit still pending in the grid, so that edit does not
                ' overwrite the values written below.
                MapSession.LayerHandler.PFlexGridAtt.RefreshEdit()

                For i = 0 To MapSession.LayerHandler.PFlexGridAtt.RowCount - 1
                    pFieldName = MapSession.LayerHandler.PFlexGridAtt.Rows(i).Cells(0).Value.ToString
                    pIndex = pFeature.Fields.FindField(pFieldName)

                    'got the index, and check if it is checked
                    If pIndex <> -1 Then
                        ' Rows whose field name is not found on the feature keep their current
                        ' value.
                        pCheckbox = MapSession.LayerHandler.PFlexGridAtt.Rows(i).Cells(1)
                        lRetVal = pCheckbox.Value
                        If lRetVal = True Then
                            'ok it is checked
                            pFieldValue = pFeature.Value(pIndex).ToString
                            ' ok the value is not null, so let's use it
                            If Not IsDBNull(pFeature.Value(pIndex)) Then
                                ' A checked field gets the feature's trimmed value, and a DBNull
                                ' value gets resource string 487 instead. An unchecked row is
                                ' blanked.
                                MapSession.LayerHandler.PFlexGridAtt.Rows(i).Cells(2).Value = Trim(pFieldValue)
                            Else
                                'otherwise, let's use zero
                                MapSession.LayerHandler.PFlexGridAtt.Rows(i).Cells(2).Value = ResourceStrings.GetString(487)
                            End If
                        Else
                            MapSession.LayerHandler.PFlexGridAtt.Rows(i).Cells(2).Value = ""
                        End If
                    End If
                Next

                ' WE FINISHED PROCESSING THE DATA 
                lRetVal = MapSession.LayerHandler.PFlexGridAtt.RefreshEdit()
            End If


        Catch ex As Exception
            'DO NOTHING
        End Try

    End Sub
    ''' <summary>
    ''' Builds a late-bound object, created from resource string 517, that holds field name and
    ''' value pairs for each checked grid row with a non-null value. On any error it shows the
    ''' message and returns Nothing.
    ''' </summary>
    Private Function CreateAndFillArrayFeatureFields() As Object
        Dim arrInfo As Object
        Dim i As Integer

        Dim pCheckbox As DataGridViewCheckBoxCell
        Dim pFieldName As String
        Dim pFieldValue As String


        Dim lRetVal As Boolean


        Dim pValue As Object

        Try
            arrInfo = CreateObject(ResourceStrings.GetString(517))
            For i = 0 To MapSession.LayerHandler.PFlexGridAtt.RowCount - 1
                pCheckbox = MapSession.LayerHandler.PFlexGridAtt.Rows(i).Cells(1)
                lRetVal = pCheckbox.Value

                If lRetVal = True Then
                    'READ THE FIELD VALUE
                    If Not MapSession.LayerHandler.PFlexGridAtt.Rows(i).Cells(2).Value Is Nothing Then
                        pFieldName = MapSession.LayerHandler.PFlexGridAtt.Rows(i).Cells(0).Value.ToString
                        pFieldValue = MapSession.LayerHandler.PFlexGridAtt.Rows(i).Cells(2).Value.ToString
                        'ADD TO THE ARRAY
                        pValue = CallByName(arrInfo, ResourceStrings.GetString(558), CallType.Get, pFieldName)
                        ' The add method is only called when the lookup for that field name gives
                        ' a false value.
                        If Not pValue Then
                            CallByName(arrInfo, ResourceStrings.GetString(571), CallType.Method, pFieldName, pFieldValue)
                        End If
                    End If
                End If

            Next
            Return arrInfo
        Catch ex As Exception
            Dim response As MsgBoxResult = MsgBox(Err.Description)
            Return Nothing
        End Try

    End Function
#End Region

End Class
End Namespace
