' An ArcMap tool that lets the user drag a rectangle over a polygon layer and hands the features
' inside it to an external runner's ET_ConvexGraphics routine. The layer is named in a session
' text box, and the tool is enabled only when that layer exists and carries the task ID field.
' OnClick caches the focus map, its display and transformation, and subscribes to the map's
' AfterDraw event. Each mouse press tracks an envelope, projects it into the layer's spatial
' reference, and counts the features inside. The runner is called only when that count is
' positive. The session object, the application hook and the runner are all shared through
' MapSession.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.COMSupport
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports Support


Namespace EvdaTo
<ComClass(ETConvexGraphics.ClassId, ETConvexGraphics.InterfaceId, ETConvexGraphics.EventsId), _
ProgId("RenveTia10.ETConvexGraphics")> _
Public NotInheritable Class ETConvexGraphics
	Inherits BaseTool

#Region "COM GUIDs"
	''' <summary>
	''' COM identities for the class, its interface and its event interface; changing any of them
	''' means the component has to be registered again.
	''' </summary>
	Public Const ClassId As String = "852bf4d6-e7ba-4c05-a1b3-8b22a9d05abb"
	Public Const InterfaceId As String = "ba17ca67-a724-4480-bc84-94c28c797d11"
	Public Const EventsId As String = "d64f9415-c65b-4a8e-a35b-b346379ffbd3"
#End Region

#Region "COM Registration Function(s)"
	<ComRegisterFunction(), ComVisibleAttribute(False)> _
	Public Shared Sub RegisterFunction(ByVal registerType As Type)
		' Required for ArcGIS Component Category Registration 
		ArcGISCategoryRegistration(registerType)

	End Sub

	<ComUnregisterFunction(), ComVisibleAttribute(False)> _
	Public Shared Sub UnregisterFunction(ByVal registerType As Type)
		' Required for ArcGIS Component Category Unregistration 
		ArcGISCategoryUnregistration(registerType)

	End Sub

	''' <summary>
	''' The key is a resource format string filled with the type's GUID. Unregistration builds the
	''' same key the same way, so both must keep using the same resource for removal to match
	''' registration.
	''' </summary>
	Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
		Dim sID As String = String.Format(My.Resources.ET_GeoTools102_5, registerType.GUID)
		MxCommands.Register(sID)

	End Sub

	Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
		Dim sID As String = String.Format(My.Resources.ET_GeoTools102_5, registerType.GUID)
		MxCommands.Unregister(sID)

	End Sub

#End Region

#Region "member variables"
	''' <summary>
	''' Holds the last result computed by Enabled, which OnCreate copies into m_enabled.
	''' </summary>
	Dim bEnable As Boolean
	Dim sLayerSymbol As String
	Dim m_pActiveView As IActiveView
	''' <summary>
	''' Declared WithEvents so RefreshMapExtent handles AfterDraw. It is assigned only in OnClick,
	''' so that handler never fires before the tool has been clicked.
	''' </summary>
	Private WithEvents m_pActiveViewEvents As Map
	Dim m_pSX As IDisplayTransformation
	Dim m_pScreenDisplay As IScreenDisplay
	''' <summary>
	''' Last pointer position, recorded by OnMouseMove.
	''' </summary>
	Dim m_lX As Integer
	Dim m_lY As Integer
	Dim blFirstMove As Boolean

#End Region

#Region "Constructor"
	Public Sub New()
		MyBase.New()

		MyBase.m_category = My.Resources.ET_GeoTools102_0
		MyBase.m_caption = My.Resources.ET_GeoTools102_81
		MyBase.m_message = My.Resources.ET_GeoTools102_82
		MyBase.m_toolTip = My.Resources.ET_GeoTools102_82
		MyBase.m_name = My.Resources.Resource1_2892
		MyBase.m_helpID = 1056
		MyBase.m_helpFile = MapSession.HelpFilePath

		'// Determine the toolbar bitmap resource.
		MyBase.m_bitmap = ImageResources.convex_g2
		' A cursor that fails to load is ignored, so the tool is still constructed and keeps the
		' default cursor.
		Try
			Dim sCursor As New MemoryStream(ImageResources.Select_Rect_ET)
			MyBase.m_cursor = New System.Windows.Forms.Cursor(sCursor)
		Catch ex As Exception
		End Try

	End Sub
#End Region

#Region "Overridden Class Methods"

	Public Overrides Sub OnCreate(ByVal hook As Object)
		Try
			' A null hook returns early and leaves m_enabled unchanged.
			If hook Is Nothing Then
				Return
			End If

			If TypeOf hook Is IMxApplication Then
				'// Save hook
				MapSession.MxApplication = CType(hook, IMxApplication)

				' bEnable holds whatever Enabled last computed, which is False if Enabled has not
				' run yet.
				Me.m_enabled = bEnable
			Else
				Me.m_enabled = False ' disable if the client is not Arc
			End If
		Catch ex As Exception
			Dim iMsgBoxResult As MsgBoxResult
			iMsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly, My.Resources.ET_GeoTools102_0)
		End Try

	End Sub
	''' <summary>
	''' Re-evaluated on every query. The layer name is trimmed, so "  Tiles " looks up "Tiles". An
	''' empty name or a missing layer gives False; otherwise the result is whether the layer has the
	''' task ID field.
	''' </summary>
	Public Overrides ReadOnly Property Enabled() As Boolean
		Get
			If Len(Trim(MapSession.Session.TextBox_TileLayerName.Text)) > 0 Then
				'
				Dim pTestFCLayer As IFeatureLayer

				Dim sLayerName As String = Trim(MapSession.Session.TextBox_TileLayerName.Text)
				pTestFCLayer = GeoHelper.ETGetLayerByName(sLayerName)

				If pTestFCLayer Is Nothing Then
					bEnable = False
				Else
					bEnable = GeoHelper.LayerHasField(My.Resources.Constant_TaskID_1, pTestFCLayer)
				End If
			Else
				bEnable = False
			End If
			
			Return bEnable
		End Get
	End Property
	Private Sub RefreshMapExtent(ByVal pDisplay As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
		Try
			' Refreshes once after a draw and then resets the flag to No, so the refresh it
			' triggers does not cause another refresh on the next AfterDraw.
			If sLayerSymbol = My.Resources.Constant_Yes Then
				m_pActiveView.Refresh()

				sLayerSymbol = My.Resources.Constant_No
			End If
		Catch ex As Exception
			Dim strMsg() As String = New String(6) {}
			strMsg(0) = My.Resources.ResKey_ErrorHandle_Number
			strMsg(1) = CStr(Err.Number())
			strMsg(2) = My.Resources.ResKey_ErrorHandle_Description
			strMsg(3) = Err.Description
			strMsg(4) = My.Resources.ResKey_ErrorHandle_Source
			strMsg(5) = Err.Source()
			strMsg(6) = My.Resources.ET_GeoTools102_193
			Dim iMsgBoxResult As MsgBoxResult = MsgBox(String.Concat(strMsg), MsgBoxStyle.OkOnly)
		End Try
	End Sub
	Public Overrides Sub OnClick()
		'
		Dim pApp As IApplication
		Dim pMxDoc As IMxDocument

		pApp = MapSession.MxApplication

		pMxDoc = pApp.Document
		m_pActiveView = pMxDoc.FocusMap
		m_pSX = m_pActiveView.ScreenDisplay.DisplayTransformation
		' Assigning a WithEvents field removes the handler from any map it held before and
		' attaches it to the current focus map.
		m_pActiveViewEvents = pMxDoc.FocusMap
		m_pScreenDisplay = m_pActiveView.ScreenDisplay
	End Sub

	Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
		Try
			' F2 opens the help topic. Any failure while opening it is swallowed.
			If keyCode = Keys.F2 Then
				MapSession.ET_ShowHelp(0, My.Resources.Constant_HelpDoc_hlp_1)
			End If
		Catch ex As Exception

		End Try
	End Sub

	Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
	End Sub

	Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
		Dim bSelected As Boolean

		Dim pActiveView As IActiveView
		Dim m_pFillGraphicEnvelope As IRubberBand
		Dim pEnv As IEnvelope
		Dim pMap As IMap = Nothing
		Dim pCursors As IMouseCursor
		Dim pCursor As IFeatureCursor = Nothing
		Dim pApp As IApplication
		Dim pMxDoc As IMxDocument = Nothing
		Dim pFClass As IFeatureClass
		Dim pFLayer As IFeatureLayer
		Dim pInvalidArea As IInvalidArea
		Dim pDataset As IGeoDataset
		Dim pSpaRef As ISpatialReference
		Try
			' The runner is created lazily on first use and then reused through MapSession.
			If MapSession.GenFunRunner Is Nothing Then
				MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
			End If

			' A fresh rubber band is made on each press; blFirstMove is reset here as well.
			m_pFillGraphicEnvelope = New RubberEnvelopeClass
			blFirstMove = True

			pApp = MapSession.MxApplication

			pMxDoc = CType(pApp.Document, IMxDocument)
			pMap = pMxDoc.FocusMap
			pActiveView = CType(pMap, IActiveView)

			'

			Dim strLayerName As String = Trim(MapSession.Session.TextBox_TileLayerName.Text)

			Dim sLayerCreateTileBy As String = MapSession.Session.TextBox_TileLayerCreateBy.Text

			Dim pArea As IArea


			pFLayer = GeoHelper.ETGetLayerByName(strLayerName)


			' A missing layer or feature class ends the press silently, with no message.
			If pFLayer Is Nothing Then
				Exit Sub
			End If

			pFClass = pFLayer.FeatureClass

			If pFClass Is Nothing Then
				Exit Sub
			End If

			pDataset = pFClass
			pSpaRef = pDataset.SpatialReference
			' TrackNew lets the user drag the rectangle on screen. A Nothing result is treated as
			' a cancelled drag.
			pEnv = m_pFillGraphicEnvelope.TrackNew(pActiveView.ScreenDisplay, Nothing)

			If pEnv Is Nothing Then
				Exit Sub
			End If


			' The envelope is tagged with the map's reference first so that Project has a source
			' to convert from into the layer's reference.
			pEnv.SpatialReference = pMap.SpatialReference

			pEnv.Project(pSpaRef)

			Dim Result As Integer

			'... get features in envelope
			Result = GeoHelper.CountFeatures(pEnv, pFClass, pSpaRef, Constant_PolygonIndex)

			' A zero or negative count ends the press without calling the runner.
			If Result <= 0 Then
				Exit Sub
			Else
				pArea = CType(pEnv, IArea)

			End If

			' The left button (1) gives False; any other button gives True, which asks for full
			' parts of every feature in the envelope.
			Dim IsPartWhole As Boolean

			'collect the select features intersect with the envelope
			If Button = 1 Then
				IsPartWhole = False
			Else
				IsPartWhole = True 'Collect full part for all features in envelope
			End If

			pCursor = GeoHelper.GetFeatureCursor(pEnv, pFClass, pSpaRef, Constant_PolygonIndex, Constant_FullPart)

			pCursors = New MouseCursor
			pCursors.SetCursor(2)

			' The runner receives the cursor, the create-by text from the session box, the feature
			' count, the application reference and the part/whole flag.
			bSelected = MapSession.GenFunRunner.ET_ConvexGraphics(pCursor, sLayerCreateTileBy, Result, CType(MapSession.MxApplication, AppRef), IsPartWhole)



		Catch ex As Exception
			' The message joins resource labels with the error's number, description and source,
			' then appends a resource string specific to this method.
			Dim strMsg() As String = New String(6) {}
			strMsg(0) = My.Resources.ResKey_ErrorHandle_Number
			strMsg(1) = CStr(Err.Number())
			strMsg(2) = My.Resources.ResKey_ErrorHandle_Description
			strMsg(3) = Err.Description
			strMsg(4) = My.Resources.ResKey_ErrorHandle_Source
			strMsg(5) = Err.Source()
			strMsg(6) = My.Resources.ET_GeoTools102_1
			MsgBox(String.Concat(strMsg))
		Finally
			' Finally also runs on each early Exit Sub inside Try, so the document, map and cursor
			' references are released on every path.
			MapHelpers.ETReleaseObject(pMxDoc)
			MapHelpers.ETReleaseObject(pMap)

			MapHelpers.ETReleaseObject(pCursor)

			pActiveView = Nothing
			pEnv = Nothing
			m_pFillGraphicEnvelope = Nothing
			pFLayer = Nothing
			pFClass = Nothing
			pSpaRef = Nothing
			pInvalidArea = Nothing
			pCursors = Nothing
			pDataset = Nothing

		End Try

	End Sub

	''' <summary>
	''' Records the pointer position only; the drag itself is tracked by TrackNew in OnMouseDown.
	''' </summary>
	Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
		Try
			m_lX = X
			m_lY = Y
		Catch ex As Exception
			Dim strMsg() As String = New String(6) {}
			strMsg(0) = My.Resources.ResKey_ErrorHandle_Number
			strMsg(1) = CStr(Err.Number())
			strMsg(2) = My.Resources.ResKey_ErrorHandle_Description
			strMsg(3) = Err.Description
			strMsg(4) = My.Resources.ResKey_ErrorHandle_Source
			strMsg(5) = Err.Source()
			strMsg(6) = My.Resources.ET_GeoTools102_2
			Dim iMsgBoxResult As MsgBoxResult = MsgBox(String.Concat(strMsg))
		End Try

	End Sub

	Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

	End Sub

#End Region

End Class
End Namespace
