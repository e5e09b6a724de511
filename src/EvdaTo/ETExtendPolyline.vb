' A map-editing tool that hands a polyline extension to GenFunRunner.ET_ExtendPolyline2, driven by
' a mouse drag on the map. OnCreate stores the application and subscribes to editor events, whose
' license check sets whether the tool is enabled. OnClick caches the active view, its display
' transformation and screen display, which every mouse and key handler then relies on, so it must
' run before them. OnMouseDown starts a rubber-band line and records the start point, OnMouseMove
' drags it, and OnMouseUp uses the start point to find exactly one feature in the editor's current
' layer before running the extension inside one editor operation. Pressing A picks the
' Extend_Action setting that OnMouseUp later reads.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports Support

Namespace EvdaTo
<ComClass(ETExtendPolyline.ClassId, ETExtendPolyline.InterfaceId, ETExtendPolyline.EventsId), _
ProgId("RenveTia10.ETExtendPolyline")> _
Public NotInheritable Class ETExtendPolyline : Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool
    ''' <summary>
    ''' These GUIDs are the COM identity used by the ComClass attribute and by registration, so
    ''' changing them leaves earlier registrations pointing at nothing.
    ''' </summary>
    Public Const ClassId As String = "a95099cf-2bea-4a1c-a6af-9d9ee513d2db"
    Public Const InterfaceId As String = "11fd44db-d463-4c01-ab13-7b205ba5fcfa"
    Public Const EventsId As String = "818d76a5-ea4d-4645-b435-b7bb792243fe"
    Private m_Editor As IEditor
    ''' <summary>
    ''' Set only by the editor start and stop handlers and returned by Enabled.
    ''' </summary>
    Private m_EnableTool As Boolean
    Private m_ActiveView As IActiveView
    Private m_displayTransform As IDisplayTransformation
    Private m_pNewLineFeedback As INewLineFeedback
    Private m_screenDis As IScreenDisplay
    Private m_CurStatus As String
    ''' <summary>
    ''' True from OnMouseDown until OnMouseUp, so the feedback line only follows the mouse during a
    ''' drag.
    ''' </summary>
    Private m_Isover As Boolean
    ''' <summary>
    ''' Last mouse position in screen pixels, kept by OnMouseMove so OnKeyUp can work at the cursor
    ''' without its own coordinates.
    ''' </summary>
    Private m_X As Integer
    Private m_Y As Integer
    ''' <summary>
    ''' Set in map coordinates on mouse down, then tagged and projected into the edit layer's
    ''' reference on mouse up.
    ''' </summary>
    Private m_pStartPoint As IPoint
    Private m_pEndPoint As IPoint
    ''' <summary>
    ''' Assigning this field in OnCreate is what hooks OnStartEditing and OnStopEditing.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' Assigned in OnClick, which hooks AfterDraw to the focus map.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map
    Public Sub New()
        MyBase.New()
        '定义按钮的属性
        '目录
        m_category = ResourceStrings.GetString(71)
        '按钮显示的文本
        m_caption = ResourceStrings.GetString(41164)
        '用于状态栏上的说明提示
        m_message = ResourceStrings.GetString(41164)
        '用于鼠标停留在按钮上时显示的提示
        m_toolTip = ResourceStrings.GetString(41547)
        '名称（一般不显示，是COM识别的ID）
        m_name = ResourceStrings.GetString(41747)
        '上下文ID
        m_helpID = 1003
        '帮助文件
        m_helpFile = MapSession.HelpFilePath
        '图片
        m_bitmap = ImageResources.extend1
        Dim pStream As System.IO.MemoryStream
        ' If the cursor resource cannot be read, a message is shown and the tool is still created,
        ' just without this cursor.
        Try              '定义十字光标的样式
            pStream = New System.IO.MemoryStream(ImageResources.sel_new1)
            Me.m_cursor = New System.Windows.Forms.Cursor(pStream)
        Catch ex As Exception
            MsgBox(Err.Description & ResourceStrings.GetString(5210))
        End Try

    End Sub
#Region "COM 注册函数"
    ''' <summary>
    ''' Run at COM registration, and the paired function below undoes it with the same key.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub
    <ComUnregisterFunction(), _
     ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The key comes from a resource format string filled with the type's GUID, so registration
        ' and unregistration always build the same key.
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region


#Region "Overridden Class Methods"

    Public Overrides Sub OnCreate(ByVal hook As Object)

        '检查Arcmap应用程序是否存在  
        '检查参数hook所指向的对象是否为有效对象
        If hook Is Nothing Then Exit Sub
        Try
            ' Only an IMxApplication hook enables the tool; the application goes into shared
            ' MapSession state that OnClick and OnMouseUp read back.
            If TypeOf hook Is IMxApplication Then

                '将hook分配给Application变量
                MapSession.MxApplication = CType(hook, IMxApplication)
                m_Editor = EditorAccess.getEditor()
                m_pEditorEvents = m_Editor

                '设置按钮有效
                Me.m_enabled = m_EnableTool

            Else
                Me.m_enabled = False
            End If

        Catch ex As Exception
            MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try

    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' Reflects only the last result of m_pEditorEvents_OnStartEditing or m_pEditorEvents_OnStopEditing, and stays False until one of
            ' them runs.
            Return m_EnableTool
        End Get
    End Property
    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Try
            ' Enabling depends on a license check; any exception turns the tool off and reports
            ' the error.
            m_EnableTool = GeoHelper.CheckLicense(ResourceStrings.GetString(3078))

        Catch
            m_EnableTool = False
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546))
        End Try
    End Sub

    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        Try
            ' On failure here m_EnableTool keeps its previous value, unlike the start-editing
            ' handler.
            m_EnableTool = GeoHelper.CheckLicense(ResourceStrings.GetString(3078))


        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629))
        End Try

    End Sub


    Private Sub m_pActiveViewEvents_AfterDraw(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            ' The status is switched after Refresh so the redraw that Refresh causes does not
            ' trigger a second refresh.
            If m_CurStatus = ResourceStrings.GetString(94) Then
                Call m_ActiveView.Refresh()

                m_CurStatus = ResourceStrings.GetString(101)
            End If


        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698))
        End Try
    End Sub


    ''' <summary>
    ''' Re-reads the focus map on each click, so switching maps takes effect once the tool is
    ''' clicked again.
    ''' </summary>
    Public Overrides Sub OnClick()
        '获取激活视图
        Dim pApp As IApplication = MapSession.MxApplication
        Dim pDoc As IMxDocument = pApp.Document
        m_ActiveView = pDoc.FocusMap
        m_displayTransform = m_ActiveView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = pDoc.FocusMap
        m_screenDis = m_ActiveView.ScreenDisplay

    End Sub

    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        ' Returning True reports the right click as handled, so the framework shows no default
        ' context menu.
        Return True
    End Function

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim m_cls As New ChoiceWithOptionsDialog
        Try

            ' Builds an envelope around the last mouse position recorded by OnMouseMove, then
            ' hands it to the chosen key action.
            Dim m_pPoint As IPoint = m_displayTransform.ToMapPoint(m_X, m_Y)
            Dim m_envelope As IEnvelope
            m_envelope = m_pPoint.Envelope
            m_envelope.Expand(1.1, 1.1, True)

            If keyCode = Keys.S Then '如果按下S键
                ' S hands the envelope to MapHelpers.ET_ExtendGetLength and returns at once.
                Dim length As Double = MapHelpers.ET_ExtendGetLength(m_envelope)
                Exit Sub

            ElseIf keyCode = Keys.A Then
                '按下A键
                Dim m_select As String = SettingsAccessor.Settings.Extend_Action
                ' The dialog opens with the current Extend_Action preselected; an empty result
                ' leaves the setting unchanged, and any other result is saved at once.
                Dim SegRelation As String = m_cls.getModalResult(ResourceStrings.GetString(41164), ResourceStrings.GetString(1178), m_select, m_envelope, ResourceStrings.GetString(41195))

                If Len(SegRelation) > 0 Then
                    SettingsAccessor.Settings.Extend_Action = SegRelation
                    SettingsAccessor.Settings.Save()
                End If

            End If
        Catch ex As Exception
            MsgBox(Err.Description & ResourceStrings.GetString(106))

        End Try

    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            m_X = X
            m_Y = Y
            ' Outside a drag only the position is recorded.
            If m_Isover = True Then
                m_pNewLineFeedback.MoveTo(m_displayTransform.ToMapPoint(X, Y))
            End If
        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(443))
        End Try

    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try

            m_Isover = True
            ' A new feedback object per press, drawn on the editor's display; OnMouseUp stops it
            ' and reads its result.
            m_pNewLineFeedback = New NewLineFeedback
            m_pNewLineFeedback.Display = m_Editor.Display
            m_pNewLineFeedback.Start(m_displayTransform.ToMapPoint(X, Y))
            ' Start point of the drag, which OnMouseUp uses to find the feature to extend.
            m_pStartPoint = m_displayTransform.ToMapPoint(X, Y)


            Exit Sub
        Catch
            '显示错误代码
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4765))
            Exit Sub
        Finally

        End Try

    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pError As Long
        Dim pCursor As IMouseCursor
        Dim mEditlar As IEditLayers
        Dim pLayer As IFeatureLayer
        Dim pGeoDatasize As IGeoDataset
        Dim pSpatialReference As ISpatialReference
        Dim pFeatureClass As IFeatureClass
        Dim opOpen As Boolean = False
        Try

            ' The runner is created on first use and then shared through MapSession.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If
            m_Isover = False


            Dim isPickup As Boolean = MapHelpers.getActivePilinePickup(m_Editor)
            ' pError records the last step reached and is appended to the error message, so a
            ' failure while projecting the end point reports 41 and one while projecting the
            ' envelope reports 43.
            pError = 1
            Dim IspickupBool As Boolean
            ' The pickup flag is True only when the saved Extend_Action equals this resource
            ' string, the choice made through the A key dialog.
            If SettingsAccessor.Settings.Extend_Action = ResourceStrings.GetString(41248) Then

                IspickupBool = True
            Else
                IspickupBool = False
            End If
            pError = 2

            Dim pApp As ESRI.ArcGIS.Framework.IApplication = MapSession.MxApplication

            pDoc = pApp.Document
            '获取激活视图
            pMap = pDoc.FocusMap
            mEditlar = m_Editor
            pLayer = mEditlar.CurrentLayer
            pFeatureClass = pLayer.FeatureClass
            '获取搜索距离
            Dim m_fuzzy As Double = SettingsAccessor.Settings.Fuzzy
            ' A zero or negative Fuzzy setting falls back to a search radius derived from the
            ' feature class.
            If m_fuzzy <= 0 Then
                m_fuzzy = MapHelpers.getMapSearchRadius(pFeatureClass)
            End If
            '获取编辑图层的空间参考
            pGeoDatasize = pLayer
            pSpatialReference = pGeoDatasize.SpatialReference

            Dim pEnvelop As IEnvelope = m_pStartPoint.Envelope
            pError = 3
            '得到搜索范围 
            pEnvelop.Expand(pDoc.SearchTolerance, pDoc.SearchTolerance, False)
            '结停止绘图，返回要创建的几何体草图
            m_pNewLineFeedback.MoveTo(m_displayTransform.ToMapPoint(X, Y))
            Dim pPolyline As IPolyline = m_pNewLineFeedback.Stop 'screen
            m_pEndPoint = m_displayTransform.ToMapPoint(X, Y)
            ' Converts the search distance at the end point between the edit layer's spatial
            ' reference and the map's, so it matches the layer's units.
            m_fuzzy = MapHelpers.getZValueWithTwoSpatialReference(m_pEndPoint, m_fuzzy, pSpatialReference, pMap.SpatialReference)
            '设置鼠标光标为等待状态
            pCursor = New MouseCursor()
            pCursor.SetCursor(2)

            '设置刷新区域
            Dim pInvArea As IInvalidArea = New InvalidArea()
            pInvArea.Display = m_Editor.Display

            pError = 4
            ' Points and envelope are first tagged with the map's reference so Project has a known
            ' source to convert from into the edit layer's reference.
            m_pStartPoint.SpatialReference = pMap.SpatialReference
            m_pEndPoint.SpatialReference = pMap.SpatialReference
            pEnvelop.SpatialReference = pMap.SpatialReference
            pError = 41
            m_pStartPoint.Project(pSpatialReference)
            m_pEndPoint.Project(pSpatialReference)
            pError = 43
            pEnvelop.Project(pSpatialReference)
            pError = 5
            '这里降低待延伸的线（参照线）增加判断是否在选择的线要素。
            Dim selectNumber As Long = GeoHelper.CountFeatures(pEnvelop, pFeatureClass, pSpatialReference, ResourceStrings.GetString(266))
            ' Exactly one feature must lie in the envelope; zero or several shows a message and
            ' leaves before any edit operation is opened, so there is nothing to abort.
            If selectNumber <> 1 Then
                MsgBox(ResourceStrings.GetString(41277))
                Exit Sub
            End If
            pError = 6
            pFeatureCursor = GeoHelper.getFeatureCursor(pEnvelop, pFeatureClass, pSpatialReference, ResourceStrings.GetString(266), ResourceStrings.GetString(287))
            pError = 61
            ' The operation opens only after the queries, and opOpen lets the Catch block abort it
            ' only while it is actually open.
            m_Editor.StartOperation()
            opOpen = True
            pError = 7
            Dim AddressOver As Boolean = SettingsAccessor.Settings.AddressOver
            Dim SegRelation2 As Boolean
            ' The runner receives the cursor over the matched feature, the projected points and
            ' envelope, the converted search distance, the redraw area and both option flags.
            SegRelation2 = MapSession.GenFunRunner.ET_ExtendPolyline2(pFeatureCursor, pLayer, pSpatialReference, m_pStartPoint, m_pEndPoint, pEnvelop, m_fuzzy, pInvArea, IspickupBool, AddressOver, CType(MapSession.MxApplication, AppRef))

            ' Closing the operation under this name makes the whole extension a single undoable
            ' step before the table and screen are refreshed.
            Call m_Editor.StopOperation(ResourceStrings.GetString(41433))
            opOpen = False
            Call TableRefresher.ET_RefreshTable(pLayer)
            pInvArea.Invalidate(esriScreenCache.esriAllScreenCaches)
            pError = 8
        Catch
            '显示错误代码
            If opOpen Then
                opOpen = False
                ' Rolls back whatever the runner changed inside the open operation.
                m_Editor.AbortOperation()
            End If
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(41468) & pError)
            Exit Sub
        Finally
            '释放内存空间
            MapHelpers.ETReleaseObject(pDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pFeatureCursor)
            pCursor = Nothing
            mEditlar = Nothing
            pLayer = Nothing
            pGeoDatasize = Nothing
            pSpatialReference = Nothing
            pFeatureClass = Nothing
        End Try

    End Sub

#End Region

End Class
End Namespace
