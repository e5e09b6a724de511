Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports Support

Namespace EvdaTo
<ComClass(ETBoundingCircleGraphics.ClassId, ETBoundingCircleGraphics.InterfaceId, ETBoundingCircleGraphics.EventsId), _
    ProgId("RenveTia10.ETBoundingCircleGraphics")> _
Public NotInheritable Class ETBoundingCircleGraphics
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "CLSID"
    ''' <summary>
    ''' These GUIDs identify the COM class. Changing them makes it a different class to anything
    ''' that registered or placed the tool.
    ''' </summary>
    Public Const ClassId As String = "8388ecb0-ad5e-4681-acc4-f5e79d235b29"
#End Region

#Region "InterfaceId"
    Public Const InterfaceId As String = "01ab3e6a-4476-4016-b93c-a198aaea2253"
#End Region

#Region "EventsId"
    Public Const EventsId As String = "0a509a37-4332-45cb-8fb6-4eb5ec44b7c8"
#End Region

#Region "Class instance counting"
    ''' <summary>
    ''' Weak references let instances be tracked without keeping them alive.
    ''' </summary>
    Private Shared instances As New List(Of WeakReference)()
#End Region

#Region "COM Registration Function(s)"
    <ComVisible(False), ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComVisible(False), ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal o As Type)
        ' The key is the class's CLSID key, e.g. "HKEY_CLASSES_ROOT\CLSID\{8388ecb0-...}", and
        ' unregistering must build the same string.
        Dim GUIDString As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", o.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(GUIDString)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal o As Type)
        Dim GUIDString As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", o.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(GUIDString)
    End Sub

#End Region

    Dim m_bEnabled As Boolean
    Dim strCmdStatus As String

    Dim m_pActiveView As IActiveView
    Private WithEvents m_pActiveViewEvents As Map

    Dim m_pDisplayTransformation As IDisplayTransformation
    Dim m_pScreenDisplay As IScreenDisplay
    Dim m_MouseX As Integer
    Dim m_MouseY As Integer
    Dim m_bIsMouseDown As Boolean

    Sub New()
        MyBase.New()

        SyncLock instances
            instances.Add(New WeakReference(Me))
        End SyncLock

        'Set the properties of the Command
        m_category = ET_Category
        m_caption = ETBoundingCircleG_Caption
        m_message = ETBoundingCircleG_MSG
        m_toolTip = ETBoundingCircleG_MSG
        m_name = ETBoundingCircleG_Name

        m_helpID = 1056
        m_helpFile = MapSession.HelpFilePath
        m_bitmap = ImageResources.b_circle_g1

        ' A cursor that fails to load is ignored, and the tool keeps the default cursor.
        Try
            m_cursor = New System.Windows.Forms.Cursor(New System.IO.MemoryStream(ImageResources.Select_Rect_ET))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The hook is stored only when the host is ArcMap. Any other host disables the tool, and a
    ''' Nothing hook leaves the enabled state as it was.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                    MapSession.MxApplication = hook
                    MyBase.m_enabled = m_bEnabled
                Else
                    MyBase.m_enabled = False
                End If
            End If

        Catch oError As Exception
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, ET_Category)
        End Try
    End Sub

    ''' <summary>
    ''' The tool is enabled only when the trimmed combo text is non-blank, names a layer found in
    ''' the map, and that layer passes the shape check.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Dim strLayerName As String
            Dim pFLayer As IFeatureLayer

            If Len(Trim(MapSession.Session.cmbSearchLayer.Text)) > 0 Then
                strLayerName = Trim(MapSession.Session.cmbSearchLayer.Text)
                pFLayer = GeoHelper.ETGetLayerByName(strLayerName)
                If pFLayer Is Nothing Then
                    m_bEnabled = False
                    ' Exit Property leaves Enabled unassigned, so it returns False, matching
                    ' m_bEnabled.
                    Exit Property
                Else
                    m_bEnabled = GeoHelper.ET_IsFeatureWithShapeLyr(ETGeneral_ETSelectedFeatures, pFLayer)
                End If
            Else
                m_bEnabled = False
            End If

            ' Assigning to the property name sets the value returned by the getter.
            Enabled = m_bEnabled
        End Get
    End Property

    Private Sub m_FrameWork_OnDraw(ByVal display As ESRI.ArcGIS.Display.IDisplay, _
                                ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw

        Try
            If Me.strCmdStatus = ETGeneral_Fixed_bbox_btn_Clicked Then
                m_pActiveView.Refresh()
                ' The status is reset after one refresh, because Refresh causes another draw that
                ' would otherwise refresh again.
                Me.strCmdStatus = ETGeneral_ETNone
            End If

        Catch oError As Exception
            Dim strErrorMessage() As String
            ReDim strErrorMessage(6)
            strErrorMessage(0) = ET_ErrorNumberFollows
            strErrorMessage(1) = CStr(Err.Number)
            strErrorMessage(2) = ET_ErrorDescriptionFollows
            strErrorMessage(3) = Err.Description
            strErrorMessage(4) = ET_ErrorSourceFollows
            strErrorMessage(5) = Err.Source
            strErrorMessage(6) = ET_ErrorIn & "ETBoundingCircleGraphics.m_FrameWork_OnDraw"
            Dim RetVal2 As MsgBoxResult = MsgBox(String.Concat(strErrorMessage))
        End Try

    End Sub

    Public Overrides Sub OnClick()
        Dim pMxApplication As IApplication
        Dim pMxDocument As IMxDocument

        pMxApplication = MapSession.MxApplication
        pMxDocument = pMxApplication.Document
        ' These fields are reassigned on every activation so they follow the document's current
        ' focus map.
        m_pActiveView = pMxDocument.FocusMap
        m_pDisplayTransformation = m_pActiveView.ScreenDisplay.DisplayTransformation

        m_pActiveViewEvents = pMxDocument.FocusMap
        m_pScreenDisplay = m_pActiveView.ScreenDisplay

    End Sub

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim arg As String
        Try
            ' F2 opens context help for this tool. Other keys are ignored.
            If keyCode = System.Windows.Forms.Keys.F2 Then
                arg = ETbbox_select_HelpTopic
                MapSession.ET_ShowHelp(HTMLHelpConstants.HH_HELP_CONTEXT, arg)
            End If

        Catch oError As Exception

        End Try

    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim bResult As Boolean
        Dim iCountSelectedFeatures As Integer
        Dim pActiveView As IActiveView
        Dim pEnv As IEnvelope
        Dim pFeatureClass As IFeatureClass
        Dim pFeatCur As IFeatureCursor = Nothing
        Dim pFLayer As IFeatureLayer
        Dim pGeoDataset As IGeoDataset
        Dim pSpaRef As ISpatialReference
        Dim pMap As IMap = Nothing
        Dim m_pMouseCursor As IMouseCursor
        Dim pMxDocument As IMxDocument = Nothing
        Dim pInvalidArea As ESRI.ArcGIS.Geodatabase.IInvalidArea
        Dim pRubberBand As IRubberBand
        'Boolean variable to control sketch
        Dim bGetRecordsFromSelect As Boolean
        Dim pMxApp As IApplication
        Dim pArea As IArea
        Dim strETSearchID As String
        Dim strLayerName As String
        Dim pAppRef As AppRef
        Dim strErrorMessage() As String
        Dim objRelease As Object

        Try
            ' The runner is created on first use and then shared through MapSession by later
            ' clicks.
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRun

            pRubberBand = New RubberEnvelope
            m_bIsMouseDown = True

            pMxApp = MapSession.MxApplication
            pMxDocument = pMxApp.Document
            pMap = pMxDocument.FocusMap
            pActiveView = pMap

            ' The combo text is the key used to find the layer. The label text is only the name
            ' handed on to the library.
            strETSearchID = Trim(MapSession.Session.cmbSearchLayer.Text)
            strLayerName = MapSession.Session.lblSearchLayer.Text

            'Return the feature layer of the search layer and its feature class
            pFLayer = GeoHelper.ETGetLayerByName(strETSearchID)
            If pFLayer Is Nothing Then Exit Sub
            pFeatureClass = pFLayer.FeatureClass
            If pFeatureClass Is Nothing Then Exit Sub

            pGeoDataset = pFeatureClass
            pSpaRef = pGeoDataset.SpatialReference

            'Track the envelope
            pEnv = pRubberBand.TrackNew(pActiveView.ScreenDisplay, Nothing) 'It return a geometery object
            ' A Nothing envelope from tracking ends the click with no query.
            If pEnv Is Nothing Then Exit Sub
            ' The tracked envelope is in map coordinates, so it is tagged with the map's spatial
            ' reference before Project. Projecting it into the feature class's reference makes the
            ' count and the query use the layer's own coordinates.
            pEnv.SpatialReference = pMap.SpatialReference
            pEnv.Project(pSpaRef)

            'Count the features of the fc inside the tracked extent
            iCountSelectedFeatures = GeoHelper.CountFeatures(pEnv, pFeatureClass, pSpaRef, ET_INTERSECT)
            ' An empty rectangle ends the click here, before any cursor is opened or the library
            ' is called.
            If iCountSelectedFeatures <= 0 Then Exit Sub

            pArea = pEnv

            ' A left click (Button 1) passes False to the library and any other button passes
            ' True, so the library receives the selection flag from here.
            If Button = 1 Then
                bGetRecordsFromSelect = False
            Else
                bGetRecordsFromSelect = True
            End If

            pFeatCur = GeoHelper.GetFeatureCursor(pEnv, pFeatureClass, pSpaRef, ET_INTERSECT, "")

            'Set the mouse cursor
            m_pMouseCursor = New MouseCursor
            m_pMouseCursor.SetCursor(2)

            pAppRef = MapSession.MxApplication
            bResult = MapSession.GenFunRunner.ET_BoundingCircleGraphics(pFeatCur, strLayerName, iCountSelectedFeatures, pAppRef, bGetRecordsFromSelect)

        Catch oError As Exception
            ReDim strErrorMessage(6)
            strErrorMessage(0) = ET_ErrorNumberFollows
            strErrorMessage(1) = CStr(Err.Number)
            strErrorMessage(2) = ET_ErrorDescriptionFollows
            strErrorMessage(3) = Err.Description
            strErrorMessage(4) = ET_ErrorSourceFollows
            strErrorMessage(5) = Err.Source
            strErrorMessage(6) = ET_ErrorIn & "ETBoundingCircleGraphics"
            Dim RetVal2 As MsgBoxResult = MsgBox(String.Concat(strErrorMessage))

        Finally
            ' Finally also runs on every Exit Sub above. pMxDocument, pMap and pFeatCur start as
            ' Nothing so they have a defined value even when the click leaves before they are set.
            objRelease = pMxDocument
            MapHelpers.ETReleaseObject(objRelease)
            objRelease = pMap
            MapHelpers.ETReleaseObject(objRelease)
            objRelease = pFeatCur
            MapHelpers.ETReleaseObject(objRelease)

            pActiveView = Nothing
            pEnv = Nothing
            pRubberBand = Nothing
            pFLayer = Nothing
            pFeatureClass = Nothing
            pSpaRef = Nothing
            pInvalidArea = Nothing
            m_pMouseCursor = Nothing
            pGeoDataset = Nothing
        End Try

    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        'Store the current mouse location
        Try
            m_MouseX = X
            m_MouseY = Y

        Catch ex As Exception
            Dim strErrorMessage() As String
            ReDim strErrorMessage(6)
            strErrorMessage(0) = ET_ErrorNumberFollows
            strErrorMessage(1) = CStr(Err.Number)
            strErrorMessage(2) = ET_ErrorDescriptionFollows
            strErrorMessage(3) = Err.Description
            strErrorMessage(4) = ET_ErrorSourceFollows
            strErrorMessage(5) = Err.Source
            strErrorMessage(6) = ET_ErrMsgTitle & ".ETbboxSel.MouseMove"
            Dim RetVal2 As MsgBoxResult = MsgBox(String.Concat(strErrorMessage))
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

End Class
End Namespace
