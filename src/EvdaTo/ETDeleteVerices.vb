' Provides an ArcMap editing tool that removes vertices in bulk from the features of the current
' edit layer that fall inside a rectangle the user drags. Editor events keep m_toolEnabled up to
' date by checking the current layer, and the Enabled property reports that flag. OnClick must run
' first: it caches the focus map's view and subscribes to its AfterDraw event. OnMouseDown then
' tracks the rectangle, projects it into the feature class's coordinates, counts the features
' inside it, and hands a cursor over them to the shared GenFunRunner inside one edit operation.
' After that it redraws the affected screen area and refreshes the layer's table.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports Support
Namespace EvdaTo
''' -------------------------------------------------------------------------
''' <summary>进行批量删除要素内的节点
''' 
''' </summary>
''' 
''' <remarks></remarks>
''' -------------------------------------------------------------------------
<ComClass(ETDeleteVerices.ClassId, _
            ETDeleteVerices.InterfaceId, _
            ETDeleteVerices.EventsId), _
        ProgId("RenveTia10.ETDeleteVerices")> _
Public NotInheritable Class ETDeleteVerices
    Inherits BaseTool

#Region "类成员变量"
    ''' <summary>
    ''' These three GUIDs are the COM identity that the ComClass attribute uses; changing any of
    ''' them registers the tool as a different COM class.
    ''' </summary>
    Public Const ClassId As String = "397c088a-5bf3-411c-91f1-dc177340d716" '类唯一标示
    Public Const InterfaceId As String = "d705a911-450c-4071-9fcf-c069a15ac325" '接口唯一标示
    Public Const EventsId As String = "2766f9a9-0420-46c1-86fc-a9314b802426"   '事件唯一标示 

    ''' <summary>
    ''' Set once in OnCreate; assigning the same editor to m_pEditorEvents is what connects the two
    ''' editor event handlers below.
    ''' </summary>
    Dim m_pEditor As IEditor
    ''' <summary>
    ''' Because this field is declared WithEvents, assigning it attaches the Handles subs; while it
    ''' is Nothing, neither SetEnableValue nor SetEnableValue_Diff runs.
    ''' </summary>
    WithEvents m_pEditorEvents As Editor
    
    ''' <summary>
    ''' Assigned in OnClick to the focus map, which attaches ActiveViewAfterDraw; before the tool is
    ''' first clicked, no AfterDraw handling takes place.
    ''' </summary>
    WithEvents m_pActiveViewEvents As Map
    'boolean变量用来控制此工具是否有效
    Private m_toolEnabled As Boolean

    ''' <summary>当前操作标志
    ''' 
    ''' </summary>
    ''' 
    ''' <remarks></remarks>
    ''' -------------------------------------------------------------------------
    Private m_LastOper As String

    ''' <summary>
    ''' These three view fields are filled together in OnClick; within this class only m_pActiveView
    ''' is read, in ActiveViewAfterDraw.
    ''' </summary>
    Dim m_pActiveView As IActiveView              '当前活动视图
    Dim m_DisplayTransformation As IDisplayTransformation
    Dim m_pScreenDisplay As IScreenDisplay

    ''' <summary>
    ''' Written on every mouse move, so these fields hold the latest pointer coordinates in screen
    ''' pixels.
    ''' </summary>
    Dim m_CurrentXTemp As Integer '追踪面时的X临时变量
    Dim m_CurrentYTemp As Integer 'Y
    ''' <summary>
    ''' True only while the rubber-band rectangle is being tracked inside OnMouseDown.
    ''' </summary>
    Dim m_clicked As Boolean ''激活追踪面时的第一次鼠标按下动作


#End Region

#Region "类实现"

    ''' <summary>设定注册表
    ''' 
    ''' </summary>
    ''' 
    ''' <remarks></remarks>
    ''' -------------------------------------------------------------------------
    'ESRI Registration 
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)

        ' COM registration hands the class GUID to the ArcGIS category helper so ArcMap lists the
        ' tool among its commands.
        ArcGISCategoryRegistration(registerType)

    End Sub

    ''' <summary>取消注册表
    ''' 
    ''' </summary>
    ''' 
    ''' <remarks></remarks>
    ''' -------------------------------------------------------------------------
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces escape String.Format, so the key ends in CLSID\ followed by the GUID
        ' wrapped in single braces.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Unregistration builds the same key, so registration and removal always target the same
        ' registry entry.
        MxCommands.Unregister(regKey)
    End Sub


    Public Sub New()
        Dim pStrm As System.IO.MemoryStream

        ' All display text comes from language lookups; caption, message and tooltip share one
        ' key, so they always show the same text.
        MyBase.m_category = RenveTiaLanguage102.GetLanguageInfo("ET_SYS")
        MyBase.m_caption = RenveTiaLanguage102.GetLanguageInfo("ET_ToolsName_DeleteVertixes")
        MyBase.m_message = RenveTiaLanguage102.GetLanguageInfo("ET_ToolsName_DeleteVertixes")
        MyBase.m_toolTip = RenveTiaLanguage102.GetLanguageInfo("ET_ToolsName_DeleteVertixes")
        MyBase.m_name = RenveTiaLanguage102.GetLanguageInfo("ET_ToolsName_DeleteVertixesEx")
        MyBase.m_helpFile = RenveTiaLanguage102.GetLanguageInfo("ET_HelpFont")

        MyBase.m_helpID = 1037


        MyBase.m_bitmap = ImageResources.delete_vertices1

        ' The Try with an empty Catch means that a resource the stream cannot turn into a cursor
        ' leaves the base class's default cursor in place, and construction still succeeds.
        Try
            '注意：此行必须放在 My.Resources 之后，否则图标显示不出来
            pStrm = New System.IO.MemoryStream(ImageResources.Select_Rect_ET)
            MyBase.m_cursor = New System.Windows.Forms.Cursor(pStrm)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>初始化
    ''' 
    ''' </summary>
    ''' 
    ''' <remarks></remarks>
    ''' -------------------------------------------------------------------------
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' With a Nothing hook, m_enabled and the editor fields are left as they are.
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = hook
                    m_pEditor = EditorAccess.GetEditor()

                    m_pEditorEvents = m_pEditor
                    m_enabled = m_toolEnabled
                Else
                    m_enabled = False
                End If
            End If

        Catch ex As Exception
            ' Errors are shown in a message box titled with the tool caption and are not rethrown,
            ' so ArcMap still creates the tool.
            Dim tempBoxResult As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly, RenveTiaLanguage102.GetLanguageInfo("ET_ToolsName_DeleteVertixes"))
        End Try

    End Sub

    ''' <summary>是否有效
    ''' 
    ''' </summary>
    ''' 
    ''' <remarks></remarks>
    ''' -------------------------------------------------------------------------
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' Availability follows m_toolEnabled, which the editor events maintain, rather than
            ' the m_enabled value set in OnCreate.
            Return m_toolEnabled
        End Get
    End Property

    ''' <summary>检测当前是否选中图层
    ''' 
    ''' </summary>
    ''' 
    ''' <remarks></remarks>
    ''' -------------------------------------------------------------------------
    Private Sub SetEnableValue() Handles m_pEditorEvents.OnStartEditing
        ' Runs when an edit session starts; the layer check decides whether the tool can be used
        ' in that session.
        Try


            'Edit
            m_toolEnabled = GeoHelper.CheckCurrentLayer(RenveTiaLanguage102.GetLanguageInfo("ET_CanEdit_01"))

        Catch ex As Exception
            ' On failure the tool disables itself before the error is shown.
            m_toolEnabled = False

            Dim tempBoxResult As MsgBoxResult = MsgBox(RenveTiaLanguage102.GetLanguageInfo("ET_ErrMessage_0001") _
                                               & Err.Number _
                                               & RenveTiaLanguage102.GetLanguageInfo("ET_ErrMessage_0002") _
                                               & Err.Description _
                                               & RenveTiaLanguage102.GetLanguageInfo("ET_ErrMessage_0003") _
                                               & Err.Source _
                                               & RenveTiaLanguage102.GetLanguageInfo("ET_TraceExtend_Message_001"))
        End Try
    End Sub

    ''' <summary>
    ''' Repeats the layer check whenever the editor's current layer changes; if the check throws,
    ''' m_toolEnabled keeps whatever value it had before.
    ''' </summary>
    Private Sub SetEnableValue_Diff() Handles m_pEditorEvents.OnCurrentLayerChanged
        Try

            'Edit
            m_toolEnabled = GeoHelper.CheckCurrentLayer(RenveTiaLanguage102.GetLanguageInfo("ET_CanEdit_01"))

        Catch ex As Exception

            Dim tempBoxResult As MsgBoxResult = MsgBox(RenveTiaLanguage102.GetLanguageInfo("ET_ErrMessage_0001") _
                                               & Err.Number _
                                               & RenveTiaLanguage102.GetLanguageInfo("ET_ErrMessage_0002") _
                                               & Err.Description _
                                               & RenveTiaLanguage102.GetLanguageInfo("ET_ErrMessage_0003") _
                                               & Err.Source _
                                               & RenveTiaLanguage102.GetLanguageInfo("ET_MovePolygonBorder_001"))
        End Try
    End Sub

    ''' <summary>视图绘制后刷新
    ''' 
    ''' </summary>
    ''' 
    ''' <remarks></remarks>
    ''' -------------------------------------------------------------------------
    Private Sub ActiveViewAfterDraw(ByVal Display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        ' AfterDraw fires for every draw phase. m_LastOper begins as Nothing, which VB treats as
        ' equal to "", so the refresh below runs only once; after that m_LastOper is non-empty,
        ' which stops the refresh from triggering itself again.
        Try
            If m_LastOper = "" Then
                m_LastOper = ResourceStrings.GetString(101)
                m_pActiveView.Refresh()
            End If
        Catch ex As Exception
            Dim tempBoxResult As MsgBoxResult = MsgBox(RenveTiaLanguage102.GetLanguageInfo("ET_ErrMessage_0001") _
                                               & Err.Number _
                                               & RenveTiaLanguage102.GetLanguageInfo("ET_ErrMessage_0002") _
                                               & Err.Description _
                                               & RenveTiaLanguage102.GetLanguageInfo("ET_ErrMessage_0003") _
                                               & Err.Source _
                                               & RenveTiaLanguage102.GetLanguageInfo("ET_TraceExtend_Message_002"))
        End Try
    End Sub


    ''' <summary>
    ''' Runs when the tool is selected. Reassigning the WithEvents field on a later click detaches
    ''' the earlier map's AfterDraw handler and attaches the current focus map's.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pApplication As IApplication
        Dim pDoc As IMxDocument

        pApplication = MapSession.MxApplication
        pDoc = pApplication.Document
        m_pActiveView = pDoc.FocusMap
        m_DisplayTransformation = m_pActiveView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = pDoc.FocusMap
        m_pScreenDisplay = m_pActiveView.ScreenDisplay


    End Sub

    ''' <summary>
    ''' Key presses are ignored; the tool reacts only to the mouse.
    ''' </summary>
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    ''' <summary>鼠标按下时,进行删除节点
    ''' 
    ''' </summary>
    ''' 
    ''' <remarks></remarks>
    ''' -------------------------------------------------------------------------
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pMxDoc As IMxDocument = Nothing
        Dim bSuccess As Boolean '成功
        Dim pMap As IMap = Nothing 'Map
        Dim pActiveView As IActiveView 'ActiveView
        Dim pDataEnv As IEnvelope
        Dim pEditLayers As IEditLayers
        Dim pEditor As IEditor
        Dim pFeatureLayer As IFeatureLayer 'FeatureLayer
        Dim pFeatureClass As IFeatureClass 'FeatureClass
        Dim pGeoDataset As IGeoDataset
        Dim featureCount As Integer '要素数量
        Dim pSpatialReference As ISpatialReference '空间参考系
        Dim pTilteFeatureCursor As IFeatureCursor = Nothing
        Dim pRubberEnv As IRubberBand
        Dim pAreaGeometry As IArea
        Dim pApplication As IApplication
        Dim pInvalidArea As IInvalidArea
        Dim pMouseCursor As IMouseCursor
        Dim bOperStarted As Boolean = False
        Try

            ' The runner is created on first use and stored in MapSession, so later clicks reuse
            ' the same instance.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRun
            End If


            m_clicked = True

            pEditor = EditorAccess.GetEditor()

            bSuccess = MapHelpers.StartEditOperation(pEditor)

            pApplication = MapSession.MxApplication
            pMxDoc = pApplication.Document
            pMap = pMxDoc.FocusMap
            pActiveView = pMap

            pEditLayers = pEditor

            ' TrackNew blocks while the user drags and returns the rectangle in map coordinates;
            ' it returns Nothing when the drag is cancelled.
            pRubberEnv = New ESRI.ArcGIS.Display.RubberEnvelope
            pDataEnv = CType(pRubberEnv.TrackNew(pMxDoc.ActiveView.ScreenDisplay, Nothing), ESRI.ArcGIS.Geometry.IEnvelope)
            m_clicked = False

            ' Exit Sub inside the Try still runs the Finally block, so the release calls happen on
            ' this path too.
            If pDataEnv Is Nothing Then Exit Sub

            ' If the editor has no current layer, the following line throws; the Catch reports the
            ' error, and bOperStarted is still False, so nothing is aborted.
            pFeatureLayer = pEditLayers.CurrentLayer
            pFeatureClass = pFeatureLayer.FeatureClass

            pGeoDataset = pFeatureClass
            pSpatialReference = pGeoDataset.SpatialReference
            ' Project needs the geometry's source spatial reference; the tracked envelope is in
            ' map units, so the map's reference is assigned first.
            pDataEnv.SpatialReference = pMap.SpatialReference
            ' The feature count and the feature query below rely on the envelope being in the
            ' feature class's coordinates.
            pDataEnv.Project(pSpatialReference)

            featureCount = GeoHelper.CountFeatures(pDataEnv, pFeatureClass, pSpatialReference, RenveTiaLanguage102.GetLanguageInfo("ET_SYS"))

            ' A feature count of 0 ends the click without touching any data.
            If featureCount = 0 Then
                Exit Sub
            End If
            pAreaGeometry = pDataEnv

            pInvalidArea = New InvalidArea
            pInvalidArea.Display = pEditor.Display

            ' The edit operation starts only after every early exit above, so cancelling the drag
            ' or getting a feature count of 0 leaves no open operation. Everything between here
            ' and StopOperation becomes a single undo step.
            pEditor.StartOperation()
            bOperStarted = True
            '获取选中的要素
            pTilteFeatureCursor = GeoHelper.GetFeatureCursor(pDataEnv, pFeatureClass, pSpatialReference, RenveTiaLanguage102.GetLanguageInfo("ET_SYS"), "")

            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)


            bSuccess = MapSession.GenFunRunner.ET_DeleteMultiVertices(pFeatureLayer, pTilteFeatureCursor, pDataEnv, featureCount, pInvalidArea, MapSession.MxApplication)
            pInvalidArea.Invalidate(CShort(esriScreenCache.esriAllScreenCaches))

            ' Closes the single undo step under the label "多节点删除" (multi-vertex deletion), which
            ' is the name shown in the undo list.
            pEditor.StopOperation("多节点删除")
            bOperStarted = False

            ' The attribute table is refreshed only after the operation is committed, so it shows
            ' the saved state.
            Call TableRefresher.ET_RefreshTable(pFeatureLayer)

        Catch ex As Exception
            Dim tempBoxResult As MsgBoxResult = MsgBox(RenveTiaLanguage102.GetLanguageInfo("ET_ErrMessage_0001") _
                                          & Err.Number _
                                          & RenveTiaLanguage102.GetLanguageInfo("ET_ErrMessage_0002") _
                                          & Err.Description _
                                          & RenveTiaLanguage102.GetLanguageInfo("ET_ErrMessage_0003") _
                                          & Err.Source _
                                          & RenveTiaLanguage102.GetLanguageInfo("ET_TraceExtend_Message_005"))
            ' The abort runs only between StartOperation and StopOperation. Failures before the
            ' operation opens, or after it closes, leave the edit stack untouched.
            If bOperStarted Then
                pEditor.AbortOperation()
            End If
        Finally
            ' The Finally block runs on every path, including the early exits; the COM objects it
            ' fetched (document, map and cursor) are released explicitly.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pTilteFeatureCursor)

            ' The remaining references are only cleared, not released through MapHelpers.
            pEditor = Nothing
            pActiveView = Nothing
            pDataEnv = Nothing
            pRubberEnv = Nothing
            pEditLayers = Nothing
            pFeatureLayer = Nothing
            pFeatureClass = Nothing
            pSpatialReference = Nothing
            pInvalidArea = Nothing
            pMouseCursor = Nothing
            pGeoDataset = Nothing
        End Try
    End Sub

    ''' <summary> MouseMove
    ''' 
    ''' </summary>
    ''' 
    ''' <remarks></remarks>
    ''' -------------------------------------------------------------------------
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, _
        ByVal Y As Integer)
        Try


            ' Each move overwrites the stored position, so the fields always hold the last
            ' coordinates the tool received.
            m_CurrentXTemp = X
            m_CurrentYTemp = Y


        Catch ex As Exception
            Dim tempBoxResult As MsgBoxResult = MsgBox(RenveTiaLanguage102.GetLanguageInfo("ET_ErrMessage_0001") _
                                           & Err.Number _
                                           & RenveTiaLanguage102.GetLanguageInfo("ET_ErrMessage_0002") _
                                           & Err.Description _
                                           & RenveTiaLanguage102.GetLanguageInfo("ET_ErrMessage_0003") _
                                           & Err.Source _
                                           & RenveTiaLanguage102.GetLanguageInfo("ET_TraceExtend_Message_003"))

        End Try
    End Sub

    ''' <summary>
    ''' Nothing happens on mouse up, because TrackNew inside OnMouseDown consumes the whole drag
    ''' until the button is released.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub


#End Region
End Class
End Namespace
