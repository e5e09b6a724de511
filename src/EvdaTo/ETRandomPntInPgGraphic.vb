Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports Support


Namespace EvdaTo
''' <summary>
''' COM-visible ArcMap tool. Clicking it asks for a target count. Each mouse press then lets the
''' user drag an envelope, finds the features of the layer named in the session's layer combo inside
''' it, and hands a cursor over them to MapSession.GenFunRunner.ET_RandomGraphicsPg together with
''' that count. The S key reopens the count prompt and F2 shows help.
''' </summary>
<ComClass(ETRandomPntInPgGraphic.ClassId, ETRandomPntInPgGraphic.InterfaceId, ETRandomPntInPgGraphic.EventsId), _
 ProgId("RenveTia10.ETRandomPntInPgGraphic")> _
Public NotInheritable Class ETRandomPntInPgGraphic
	Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

	#Region "COM GUIDs"

	'-------------------------------------
	'GUIDs for the component
	'-------------------------------------
	Public Const ClassId   As String = "65812c4a-dcc7-42aa-93f2-1914bff8ba81"
	Public Const InterfaceId   As String = "cdd88c85-a948-48e6-b443-1a85fd61660e"
	Public Const EventsId  As String = "4401d2bc-87dd-4ecb-9c98-348f7ab0d773"

    ''' <summary>
    ''' Every constructed instance adds a weak reference to itself here, so the shared list can
    ''' track instances without keeping them from being collected.
    ''' </summary>
    Private Shared s_instances As New List(Of WeakReference)

#End Region

	Public Sub New()

        ' The lock serializes adds to the shared List, which does not synchronize concurrent
        ' writers by itself.
        SyncLock ETRandomPntInPgGraphic.s_instances
            ETRandomPntInPgGraphic.s_instances.Add(New WeakReference(Me))
        End SyncLock

		' BaseTool's display fields are filled from numbered resource strings. The message and
		' tooltip share the same string.
		m_category = ResourceStrings.GetString(71)
        m_caption = ResourceStrings.GetString(10007)
        m_message = ResourceStrings.GetString(10072)  ' descriptions.
        m_toolTip = ResourceStrings.GetString(10072)  ' descriptions.
        m_name = ResourceStrings.GetString(10244)
        m_helpID = 1056
        m_helpFile = MapSession.HelpFilePath
        m_bitmap = ImageResources.random_pnt_in_pg
        ' If the embedded bytes cannot be read as a cursor, the exception is swallowed and
        ' m_cursor keeps whatever BaseTool gave it.
        Try
            Dim tempMemoryStream As New MemoryStream(ImageResources.Select_Rect_ET)

            m_cursor = New System.Windows.Forms.Cursor(tempMemoryStream)
        Catch ex As Exception
        End Try

	End Sub

	Private Shared Sub _ETRandomPntInPgGraphic_Register(ByVal MyType As Type)
		' The registry key is resource string 1 formatted with the type's GUID. Unregister builds
		' the key the same way, so the two must stay in step.
		Dim regKey As String = [String].Format(ResourceStrings.GetString(1), MyType.GUID)
		MxCommands.Register(regKey)
	End Sub

	Private Shared Sub _ETRandomPntInPgGraphic_Unregister(ByVal MyType As Type)
		Dim regKey As String = [String].Format(ResourceStrings.GetString(1), MyType.GUID)
		MxCommands.Unregister(regKey)
    End Sub

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Registration tools such as regasm call these hooks. ComVisible(False) keeps the hooks off
    ''' the COM interface itself.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        _ETRandomPntInPgGraphic_Register(registerType)

    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        _ETRandomPntInPgGraphic_Unregister(registerType)
    End Sub

#End Region
    '-------------------------------------
    'Implementation of the command
    '   Overriding the following basic item:
    'OnCreate, OnClick, OnMouseDown, OnKeyDown
    'OnMouseMove, OnMouseUp, OnKeyUp
    '------------------------------------

    Private boolCurEnabled As Boolean
    ''' <summary>
    ''' AfterDraw compares this value with resource strings 94 and 101 to decide whether to refresh
    ''' the view.
    ''' </summary>
    Private m_refreshState As String
    'Used to reset back to last color for general edit graphics

    Private ETActiveView As ESRI.ArcGIS.Carto.IActiveView
    ''' <summary>
    ''' WithEvents lets refreshGraphicsContainer receive the map's AfterDraw. The field is only
    ''' assigned in OnClick, so no draw events arrive before the tool is clicked.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map

    ''' <summary>
    ''' These fields are cached by OnClick and OnMouseMove. OnKeyUp needs all of them to turn the
    ''' last mouse position into a map point.
    ''' </summary>
    Private m_pDisplayTransformation As IDisplayTransformation
    Private m_pScreenDisplay As IScreenDisplay
    Private m_mouseX As Integer
    Private m_mouseY As Integer
    Private m_GeoMouseDownCommand As Boolean

    ''' <summary>
    ''' Count passed to ET_RandomGraphicsPg and offered as the prompt's default. It starts at 0 and
    ''' is only replaced by positive input.
    ''' </summary>
    Private nTargets As Integer

    ''' <summary>
    ''' Only an IMxApplication hook is stored in MapSession. m_enabled then copies the value last
    ''' computed by the Enabled getter, which is False until that getter runs. A Nothing hook leaves
    ''' m_enabled unchanged.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = CType(hook, IMxApplication)
                    m_enabled = boolCurEnabled
                Else
                    m_enabled = False
                End If
            End If
        Catch
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(71))
        End Try
    End Sub

	'Enabled only when the selected layer exists
	'and holds polygons;
	'If not enabled should be grayed out
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Dim strLayerName As String
            Dim pFeatLayer As IFeatureLayer

            ' The getter recomputes on every query. A blank layer name or an unknown layer gives
            ' False. Otherwise GeoHelper.CheckLicense decides, using resource string 2053 and the
            ' layer. The result is cached in boolCurEnabled for OnCreate.
            If Len(Trim(MapSession.Session.cboLayer.Text)) > 0 Then
                strLayerName = Trim(MapSession.Session.cboLayer.Text)
                pFeatLayer = GeoHelper.ETGetLayerByName(strLayerName)
                If pFeatLayer Is Nothing Then
                    boolCurEnabled = False
                Else
                    'check whether current selected layer is a polygon
                    'featureclass
                    boolCurEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(2053), pFeatLayer)
                End If
            Else
                boolCurEnabled = False
            End If
            Return boolCurEnabled

        End Get

    End Property

	Private Sub refreshGraphicsContainer(ByVal pScrDis As IDisplay, _
	 ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
		Try

			' Refreshes once per change of m_refreshState. Resetting it afterwards stops each later
			' draw from refreshing again.
			If m_refreshState = ResourceStrings.GetString(94) Then
				ETActiveView.Refresh()
				m_refreshState = ResourceStrings.GetString(101)
			End If
		Catch
            ' Error details are joined with resource-string separators. The MsgBox result is not
            ' acted on.
            Dim msg As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) + CStr(Err.Number) + ResourceStrings.GetString(352) + Err.Description + ResourceStrings.GetString(357) + Err.Source + ResourceStrings.GetString(4698))
		End Try

	End Sub

	Public Overrides Sub OnClick()

		Dim pApp As ESRI.ArcGIS.Framework.IApplication = CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.IApplication)

		Dim pDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = CType(pApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
		' The focus map is cast two ways: as IActiveView for drawing and the display
		' transformation, and as Map so its AfterDraw events reach this class.
		ETActiveView = CType(pDoc.FocusMap, ESRI.ArcGIS.Carto.IActiveView)
		m_pDisplayTransformation = ETActiveView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = CType(pDoc.FocusMap, ESRI.ArcGIS.Carto.Map)
		m_pScreenDisplay = ETActiveView.ScreenDisplay

		Dim objSetTarget As NumericInputForm
		Dim curTarget As Double

		objSetTarget = New NumericInputForm
		Dim lastExtent As IEnvelope = ETActiveView.Extent
		' The form shows the current nTargets as its default and receives the current extent.
		curTarget = objSetTarget.getModalResult(ResourceStrings.GetString(9965), CStr(nTargets), ResourceStrings.GetString(9992), False, lastExtent)
		If curTarget > 0 Then
			' CInt rounds to the nearest integer, with halves going to even: 3.7 becomes 4 and 2.5
			' becomes 2. Zero or negative input keeps the previous count and shows message 6834.
			nTargets = CInt(curTarget)
		Else

			Dim msg As MsgBoxResult = MsgBox(ResourceStrings.GetString(6834))
		End If

	End Sub
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

        Try


            Dim PolyPnt As IPoint

            ' The display transformation converts the screen pixel coordinates stored by
            ' OnMouseMove into map coordinates.
            PolyPnt = m_pDisplayTransformation.ToMapPoint(m_mouseX, m_mouseY)


            Dim Envi As IEnvelope

            ' This envelope around the pointer is passed to the count prompt in place of the view
            ' extent that OnClick uses.
            Envi = PolyPnt.Envelope
            Envi.Expand(1.1, 1.1, True)
            Select Case keyCode

                ' keyCode is compared with Windows Forms key codes, so S matches key code 83
                ' whether or not Shift is held.
                Case Keys.S

                    Dim objSetTarget As NumericInputForm
                    Dim curTarget As Double

                    objSetTarget = New NumericInputForm

                    curTarget = objSetTarget.getModalResult(ResourceStrings.GetString(9965), CStr(nTargets), ResourceStrings.GetString(9992), False, Envi)
                    If curTarget > 0 Then
                        nTargets = CInt(curTarget)
                    Else

                        Dim msg As MsgBoxResult = MsgBox(ResourceStrings.GetString(6834))
                    End If


                Case Keys.F2
                    Dim pApplCntTipHelp As String = ResourceStrings.GetString(6015)
                    MapSession.ET_ShowHelp(0, pApplCntTipHelp)


            End Select

        Catch
            ' Any failure, including use before OnClick has set the display transformation, ends
            ' in this message box.
            Dim msg As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.GetString(106))
        End Try

    End Sub
    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim pApp As IApplication
        Dim pDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pActiveView As IActiveView
        Dim pNewEnvelope As IEnvelope

        Dim pPointFeatureClass As IFeatureClass
        Dim pPointFeatureCursor As IFeatureCursor = Nothing

        Dim pFeatureLayer As IFeatureLayer
        Dim pInvalidArea As IInvalidArea
        Dim pRubberBand As IRubberBand
        Dim pGeoDataset As IGeoDataset
        Dim pSpatialReference As ISpatialReference
        Dim pMouseCursor As IMouseCursor
        Dim pArea As IArea
        Dim featureCount As Integer
        Dim pAppRef As AppRef

        Dim sLineName As String
        Dim sDisplayText As String
        Dim boolArcSDE As Boolean

        Try

            ' The runner is created once on first use and then shared through MapSession.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass()
            End If

            ' The rubber band lets the user drag a rectangle on the screen display. If no envelope
            ' comes back, the handler returns without querying.
            pRubberBand = New RubberEnvelopeClass
            m_GeoMouseDownCommand = True
            pApp = CType(MapSession.MxApplication, IApplication)
            pDoc = CType(pApp.Document, IMxDocument)
            pMap = pDoc.FocusMap
            pActiveView = CType(pMap, IActiveView)

            ' The layer comes from the session's layer combo and the display field from its field
            ' combo.
            sLineName = MapSession.Session.cboLayer.Text
            sDisplayText = MapSession.Session.cboField.Text

            pFeatureLayer = GeoHelper.ETGetLayerByName(sLineName)
            If pFeatureLayer Is Nothing Then
                Exit Sub
            End If
            pPointFeatureClass = pFeatureLayer.FeatureClass
            If pPointFeatureClass Is Nothing Then Exit Sub

            pGeoDataset = CType(pPointFeatureClass, IGeoDataset)
            pSpatialReference = pGeoDataset.SpatialReference

            pNewEnvelope = CType(pRubberBand.TrackNew(pActiveView.ScreenDisplay, Nothing), IEnvelope)

            If pNewEnvelope Is Nothing Then
                Exit Sub
            End If

            ' The tracked envelope is in the map's spatial reference. Tagging it and then
            ' projecting it to the layer's reference makes the spatial query compare matching
            ' coordinates.
            pNewEnvelope.SpatialReference = pMap.SpatialReference

            pNewEnvelope.Project(pSpatialReference)
            ' Counting first lets an empty rectangle exit before any cursor is opened. The count
            ' is also passed on to ET_RandomGraphicsPg.
            featureCount = GeoHelper.CountFeatures(pNewEnvelope, pPointFeatureClass, pSpatialReference, ResourceStrings.GetString(266))

            If featureCount <= 0 Then Exit Sub

            pArea = CType(pNewEnvelope, IArea)

            ' The cursor uses the same resource string 266 as the count, plus resource string 474.
            pPointFeatureCursor = GeoHelper.GetFeatureCursor(pNewEnvelope, pPointFeatureClass, pSpatialReference, ResourceStrings.GetString(266), ResourceStrings.GetString(474))

            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)
            ' Set number
            pAppRef = CType(MapSession.MxApplication, AppRef)
            ' The runner receives the feature cursor, the display field, the feature count,
            ' nTargets and the application reference.
            boolArcSDE = MapSession.GenFunRunner.ET_RandomGraphicsPg(pPointFeatureCursor, sDisplayText, featureCount, nTargets, pAppRef)

        Catch
            Dim msg As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) + CStr(Err.Number) + ResourceStrings.GetString(352) + Err.Description + ResourceStrings.GetString(357) + Err.Source + ResourceStrings.GetString(1275))

        Finally

            ' Finally also runs on each early Exit Sub. Only the document, map and cursor go
            ' through ETReleaseObject; the other references are just cleared.
            MapHelpers.ETReleaseObject(pDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pPointFeatureCursor)
            pActiveView = Nothing
            pNewEnvelope = Nothing
            pRubberBand = Nothing
            pFeatureLayer = Nothing
            pPointFeatureClass = Nothing
            pSpatialReference = Nothing
            pInvalidArea = Nothing
            pMouseCursor = Nothing
            pGeoDataset = Nothing

        End Try
    End Sub
	Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

		Try

			' These coordinates are the only input OnKeyUp has for the pointer position.
			m_mouseX = X
			m_mouseY = Y

		Catch e As System.Exception
            MsgBox(ResourceStrings.GetString(339) + CStr(Err.Number) + ResourceStrings.GetString(352) + Err.Description + ResourceStrings.GetString(357) + Err.Source + ResourceStrings.GetString(4808))

		End Try

	End Sub

	''' <summary>
	''' Nothing happens on release, because the whole drag and query run inside OnMouseDown.
	''' </summary>
	Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

	End Sub

End Class
End Namespace
