' An ArcMap editing tool lets the user drag a rubber-band line between two snapped map points,
' then passes the start point, end point and focus map to EditorAccess.ETMoveShape. OnCreate ties
' the tool to an editor object, which also serves as the snapping environment. Editor events
' recompute m_enabled, which Enabled reports, from the selection on the current edit layer.
' OnClick must run before the mouse handlers, because it fills the display transformation and
' feedback fields they use. OnMouseMove keeps m_pSnapPoint current, OnMouseDown starts the line
' there and OnMouseUp ends it and performs the move.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.IO
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports GenFunRuntime
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF
Imports Support

Namespace EvdaTo
''' <summary>
''' ComClass takes its class and events identifiers from the constants declared below, and ProgId is
''' the name under which the tool is registered.
''' </summary>
<ComClass(ETMoveShapes.ClassId, "b6817f35-9562-448c-bd1e-0c6586a5f2b0", _
 ETMoveShapes.EventsId), _
 ProgId("RenveTia10.ETMoveShapes")> _
Public NotInheritable Class ETMoveShapes
	Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool


	''' <summary>
	''' Created in OnCreate and then reused through casts: as IEditLayers for the current layer, as
	''' ISnapEnvironment for snapping, and for its Display and InvertAgent.
	''' </summary>
	Private m_editor As IEditor
	''' <summary>
	''' Starts False, so the tool stays disabled until an editor event finds selected features on
	''' the current edit layer.
	''' </summary>
	Private m_enabled As Boolean
#Region "Class Constructor"
	''' <summary>
	''' Captions, messages and the name come from the resource string table. If building the cursor
	''' from the embedded image bytes fails, a message is shown and construction still completes
	''' without a custom cursor.
	''' </summary>
	Public Sub New()
		MyBase.m_category = ResourceStrings.etxt(71)
		MyBase.m_caption = ResourceStrings.etxt(58854)
		MyBase.m_message = ResourceStrings.etxt(58877)
		MyBase.m_toolTip = ResourceStrings.etxt(58877)
		MyBase.m_name = ResourceStrings.etxt(57975)
		MyBase.m_helpID = 1023
		MyBase.m_helpFile = MapSession.HelpFilePath
		MyBase.m_bitmap = ImageResources.moveShapes2
		Try
			Dim ms As System.IO.MemoryStream = _
			  New System.IO.MemoryStream(ImageResources.sel_new1)
			MyBase.m_cursor = New System.Windows.Forms.Cursor(ms)
		Catch ex As Exception
			MsgBox(Err.Description & ResourceStrings.etxt(5210))
		End Try
	End Sub
#End Region

#Region "Common Registration"
	<ComRegisterFunction(), ComVisible(False)> Public Shared Sub RegisterFunction(ByVal registerType As Type)
		'Required for ArcGIS Component Category Registrar support
		ArcGISCategoryRegistration(registerType)
	End Sub

	<ComUnregisterFunction(), ComVisible(False)> Public Shared Sub UnregisterFunction(ByVal registerType As Type)
		'  Required for ArcGIS Component Category Registrar support
		ArcGISCategoryUnregistration(registerType)
	End Sub

	Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
		' The registration key is formed by formatting a resource string with the type's GUID, so
		' registration and unregistration always address the same key.
		Dim regKey As String = String.Format(ResourceStrings.etxt(1), registerType.GUID)
		MxCommands.Register(regKey)
	End Sub

	Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
		Dim regKey As String = String.Format(ResourceStrings.etxt(1), registerType.GUID)
		MxCommands.Unregister(regKey)
	End Sub
#End Region


	Public Const ClassId As String = "d46bc5d9-b6f8-4d4b-a3da-bf577978ec27"
	Public Const InterfaceId As String = "b6817f35-9562-448c-bd1e-0c6586a5d2b0"
	Public Const EventsId As String = "6efa849b-72f2-4041-9d3d-190c5368c93b"

	Private m_activeView As IActiveView
	Private m_displayTransformation As IDisplayTransformation
	Private m_feedback As INewLineFeedback
	Private m_screenDisplay As IScreenDisplay
	''' <summary>
	''' Compared in F_Draw_Feedback: when it equals resource string 94, the next redraw triggers one
	''' extra refresh and the state then moves to string 101.
	''' </summary>
	Private m_refreshState As String
	''' <summary>
	''' Last mouse position in screen pixels, recorded on every move.
	''' </summary>
	Private mx, my As Integer

	Private m_pSnapEnv As ISnapEnvironment
	Private m_pSnapPoint As IPoint

	''' <summary>
	''' True once a snap agent has been drawn, so the next move erases it by inverting it again
	''' before drawing at the new point. OnClick resets it so the first move does not invert an
	''' agent that was never drawn.
	''' </summary>
	Private m_bFeedbackDisplayStyleValid As Boolean


#Region "Synchronize MxDocument with EditorEvents"
	''' <summary>
	''' Typed as the Editor class so WithEvents can receive OnStartEditing, OnStopEditing and
	''' OnSelectionChanged.
	''' </summary>
	Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor

	''' <summary>
	''' Assigned in OnClick, which routes the focus map's AfterDraw event to F_Draw_Feedback.
	''' </summary>
	Private WithEvents m_pActiveViewEvents As Map
#End Region

	''' <summary>
	''' Only an IMxApplication hook sets the tool up; any other hook disables it, and a Nothing hook
	''' changes nothing. The application is stored in MapSession because OnClick, OnMouseUp and
	''' Refresh read it from there.
	''' </summary>
	Public Overrides Sub OnCreate(ByVal hook As Object)
		Try
			If (Not (hook) Is Nothing) Then
				If (TypeOf hook Is IMxApplication) Then
					' This new application variable is to be passed to utilityFunctions
					MapSession.MxApplication = hook
					'Initialize the Editor 
					m_editor = New ESRI.ArcGIS.Editor.Editor()
					m_pEditorEvents = m_editor
					' Enable
					MyBase.m_enabled = m_enabled


					m_pSnapPoint = New Point
					' The editor is also the snapping environment that OnMouseMove calls.
					m_pSnapEnv = m_editor

				Else
					MyBase.m_enabled = False
				End If
			End If
		Catch ex As Exception
			Dim mmm As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly + _
			   MsgBoxStyle.Information, ResourceStrings.etxt(71))
		End Try
	End Sub

	Public Overrides ReadOnly Property Enabled() As Boolean
		Get
			Return m_enabled
		End Get
    End Property


    ''' <summary>
    ''' Resets m_enabled to False first, so every early exit leaves the tool disabled. It is set
    ''' True only when the current edit layer has a feature class and a selection count above zero;
    ''' for example, 3 selected features enable the tool and 0 do not.
    ''' </summary>
    Private Sub F_Enable_Disable() Handles m_pEditorEvents.OnStartEditing
        Try
            m_enabled = False

            Dim pEditor As IEditLayers = m_editor
            Dim pFeatLayer As IFeatureLayer = pEditor.CurrentLayer
            If pFeatLayer Is Nothing Then
                Exit Sub
            End If
            Dim pFeatureClass As IFeatureClass = pFeatLayer.FeatureClass()
            If pFeatureClass Is Nothing Then
                Exit Sub
            End If
            Dim pFeatureSelection As IFeatureSelection = pFeatLayer
            Dim pSelectionSet As ISelectionSet2 = pFeatureSelection.SelectionSet
            Dim j As Long
            j = pSelectionSet.Count
            If j > 0 Then
                m_enabled = True
            End If
        Catch
            m_enabled = False

            Dim m As String() = {ResourceStrings.etxt(339), CType(Err.Number, String), ResourceStrings.etxt(352), Err.Description, ResourceStrings.etxt(357), Err.Source, ResourceStrings.etxt(4546)}
            Dim icon As MsgBoxResult = MsgBox(String.Concat(m))
        End Try
    End Sub

    ''' <summary>
    ''' Repeats the same selection check when editing stops. Unlike the start handler, its Catch
    ''' block leaves m_enabled as it was when the error occurred.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        Try

            m_enabled = False

            Dim pEditor As IEditLayers = m_editor
            Dim pFeatLayer As IFeatureLayer = pEditor.CurrentLayer
            If pFeatLayer Is Nothing Then
                Return
            End If
            Dim pFeatureClass As IFeatureClass = pFeatLayer.FeatureClass
            If pFeatureClass Is Nothing Then
                Return
            End If
            Dim pFeatureSelection As IFeatureSelection = pFeatLayer
            Dim pSelectionSet As ISelectionSet2 = pFeatureSelection.SelectionSet
            Dim j As Long
            j = pSelectionSet.Count
            If j > 0 Then
                m_enabled = True
            End If

        Catch
            Dim m As String() = {ResourceStrings.etxt(339), CType(Err.Number, String), ResourceStrings.etxt(352), Err.Description, ResourceStrings.etxt(357), Err.Source, ResourceStrings.etxt(4629)}
            Dim icon As MsgBoxResult = MsgBox(String.Concat(m))
        End Try


    End Sub


    ''' <summary>
    ''' Runs on every selection change, so this handler is the one that usually switches the tool on
    ''' and off as features are selected or cleared.
    ''' </summary>
    Private Sub m_pEditorEvents_OnSelectionChanged() Handles m_pEditorEvents.OnSelectionChanged
        Try

            m_enabled = False

            Dim pEditor As IEditLayers = m_editor
            Dim pFeatLayer As IFeatureLayer = pEditor.CurrentLayer
            If pFeatLayer Is Nothing Then
                Return
            End If
            Dim pFeatureClass As IFeatureClass = pFeatLayer.FeatureClass
            If pFeatureClass Is Nothing Then
                Return
            End If
            Dim pFeatureSelection As IFeatureSelection = pFeatLayer
            Dim pSelectionSet As ISelectionSet2 = pFeatureSelection.SelectionSet
            Dim j As Long
            j = pSelectionSet.Count
            If j > 0 Then
                m_enabled = True
            End If

        Catch
            Dim m As String() = {ResourceStrings.etxt(339), CType(Err.Number, String), ResourceStrings.etxt(352), Err.Description, ResourceStrings.etxt(357), Err.Source, ResourceStrings.etxt(4629)}
            Dim icon As MsgBoxResult = MsgBox(String.Concat(m))
        End Try


    End Sub


	''' <summary>
	''' After the map draws, an extra refresh is issued only while m_refreshState holds the
	''' triggering value, and the state is switched at once so the refresh does not repeat on the
	''' next draw.
	''' </summary>
	Private Sub F_Draw_Feedback(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
		Try
			If (m_refreshState = ResourceStrings.etxt(94)) Then
				m_activeView.Refresh()
				m_refreshState = ResourceStrings.etxt(101)
			End If
		Catch
            Dim m As String() = {ResourceStrings.etxt(339), CType(Err.Number, String), ResourceStrings.etxt(352), Err.Description, ResourceStrings.etxt(357), Err.Source, ResourceStrings.etxt(4698)}
            Dim icon As MsgBoxResult = MsgBox(String.Concat(m))
        End Try


    End Sub


	''' <summary>
	''' Binds the tool to the focus map each time it is activated, so the mouse handlers work
	''' against the current map's display.
	''' </summary>
	Public Overrides Sub OnClick()
		Dim pApp As IApplication

		pApp = MapSession.MxApplication

		Dim pMxDocument As IMxDocument = pApp.Document
		' Reference the tool implementation of the current active view
		m_activeView = pMxDocument.FocusMap
		m_displayTransformation = m_activeView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = pMxDocument.FocusMap
		m_screenDisplay = m_activeView.ScreenDisplay
		'Set up the module-level variables
		m_bFeedbackDisplayStyleValid = False


        m_pActiveViewEvents = pMxDocument.FocusMap
		m_screenDisplay = m_activeView.ScreenDisplay
		' A feedback object exists before the first press because OnMouseMove calls MoveTo on it.
		m_feedback = New NewLineFeedback
    End Sub

	Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
	End Sub

	Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

	End Sub

	''' <summary>
	''' The snap agent is drawn by inversion, so drawing it twice at the same point erases it. The
	''' old agent is therefore inverted away before the new pixel position is converted to map
	''' units, snapped, and drawn again.
	''' </summary>
	Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
		Try
			mx = X : my = Y
			Dim bSnapped As Boolean

			' A device context of 0 makes InvertAgent draw to the editor's own display.
			If m_bFeedbackDisplayStyleValid Then m_editor.InvertAgent(m_pSnapPoint, 0)
			m_bFeedbackDisplayStyleValid = True

			' get the point from the map
			m_pSnapPoint = m_displayTransformation.ToMapPoint(X, Y)

			' snap the point
			bSnapped = m_pSnapEnv.SnapPoint(m_pSnapPoint)

			m_editor.InvertAgent(m_pSnapPoint, 0)
			' update the current mouse location for the feedback
			m_feedback.MoveTo(m_pSnapPoint)
		Catch ex As Exception
            Dim m As String() = {ResourceStrings.etxt(339), CType(Err.Number, String), ResourceStrings.etxt(352), Err.Description, ResourceStrings.etxt(357), Err.Source, ResourceStrings.etxt(443)}
            Dim icon As MsgBoxResult = MsgBox(String.Concat(m))
		End Try

	End Sub


	Private mb_MouseDown As Boolean
	Private mpt_Start, mpt_End As IPoint
	''' <summary>
	''' The line starts from the last snapped point computed by OnMouseMove, not from the raw X and
	''' Y of the click.
	''' </summary>
	Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
		Try
			mb_MouseDown = True

			m_feedback = New NewLineFeedback
			' The feedback draws on the editor's display, which is where the snap agent is drawn
			' too.
			m_feedback.Display = m_editor.Display
			mpt_Start = m_pSnapPoint
			m_feedback.Start(mpt_Start)

			Exit Sub
		Catch
            Dim m As String() = {ResourceStrings.etxt(339), CType(Err.Number, String), ResourceStrings.etxt(352), Err.Description, ResourceStrings.etxt(357), Err.Source, ResourceStrings.etxt(4765)}
            Dim icon As MsgBoxResult = MsgBox(String.Concat(m))
		Finally
		End Try
	End Sub

	''' <summary>
	''' The end point is the latest snapped point. The line and the start point kept from
	''' OnMouseDown are handed, with the focus map, to ETMoveShape.
	''' </summary>
	Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pEditLayers As IEditLayers
        Dim pFeatClass As IFeatureClass
        Dim pFeatLayer As IFeatureLayer
        Dim pGeoDataset As IGeoDataset
        Dim pSpatialRef As ISpatialReference
        Dim pCursor As IMouseCursor
        Dim pMxD As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pRefcurFC As IFeatureCursor = Nothing
        Dim lCount As Long

		Try
			' The shared runner is created on first use and kept in MapSession for later calls.
			If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass

            mb_MouseDown = False
            Dim BB As Boolean
            Dim pApp As IApplication = MapSession.MxApplication
            pMxD = pApp.Document
            pMap = pMxD.FocusMap

			mpt_End = m_pSnapPoint
			m_feedback.MoveTo(m_pSnapPoint)
			' Stop ends the rubber-band drawing and returns the line from start to end.
			Dim pLine As IPolyline = m_feedback.Stop


            pCursor = New MouseCursor
            ' Switches the cursor before the move starts, so the user sees the change while
            ' ETMoveShape runs.
            pCursor.SetCursor(2)


            BB = EditorAccess.ETMoveShape(mpt_Start, mpt_End, pMap)
            Exit Sub
		Catch
            ' lCount is never assigned here, so the message always ends with 0.
            Dim m As String() = {ResourceStrings.etxt(339), CType(Err.Number, String), ResourceStrings.etxt(352), Err.Description, ResourceStrings.etxt(357), Err.Source, ResourceStrings.etxt(45774), CType(lCount, String)}
            Dim icon As MsgBoxResult = MsgBox(String.Concat(m))

		Finally
            ' The Finally block releases the COM references to the document and map on both the
            ' success path and the error path.
            MapHelpers.ETReleaseObject(pMxD)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pRefcurFC)

            pCursor = Nothing
            pEditLayers = Nothing
            pFeatLayer = Nothing
            pGeoDataset = Nothing
            pSpatialRef = Nothing
            pFeatClass = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Called when the window repaints; it redraws the snap agent and the feedback line into the
    ''' given device context. Errors are swallowed so a repaint never shows a message.
    ''' </summary>
    Public Overrides Sub Refresh(ByVal hDC As Integer)
        Dim pApp As IApplication = MapSession.MxApplication
        Dim pMxDocument As IMxDocument = pApp.Document

        Try
            m_editor.InvertAgent(m_pSnapPoint, hDC)

            If Not (m_feedback Is Nothing) Then
                m_feedback.Refresh(hDC)
            End If

            Exit Sub
        Catch ex As Exception

        Finally
            ' Releases the document reference taken at the top, even when drawing fails.
            MapHelpers.ETReleaseObject(pMxDocument)
        End Try

    End Sub

End Class
End Namespace
