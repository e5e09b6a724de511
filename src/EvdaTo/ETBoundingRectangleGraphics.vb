' Adds an ArcMap tool that lets the user drag a rectangle and passes the features of a chosen
' layer that fall inside it to a shared runner object. The tool registers itself as an ArcMap
' command through COM, and it is enabled only when the layer named in the session's search-centre
' text exists and passes a license check. OnCreate must store the application hook before OnClick
' can capture the focus map and attach the after-draw handler. OnMouseDown tracks the rectangle,
' projects it into the layer's spatial reference, counts and selects the features, and hands the
' cursor, the search-data text and the count to GenFunRunner.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI
Imports GenFunRuntime
Imports Support

Namespace EvdaTo
''' <summary>
''' 矩形显示范围
''' </summary>
<ProgId("RenveTia10.ETBoundingRectangleGraphics"), _
    ComClass(ETBoundingRectangleGraphics.ClassId, ETBoundingRectangleGraphics.InterfaceId, ETBoundingRectangleGraphics.EventsId)> _
Public NotInheritable Class ETBoundingRectangleGraphics
    Inherits BaseTool

#Region "COM 注册函数"
    '备注: 不要修改此 ID 字符串的内容。
    Public Const ClassId As String = "c6463637-a621-4c56-9e26-f68229fe8c04"
    ''' <summary>
    ''' ComClass on the class refers to these GUIDs together with ClassId, so they fix the COM
    ''' identity that registration writes for the tool.
    ''' </summary>
    Public Const InterfaceId As String = "44b30ec2-d01b-4ad5-bf05-eec531f345d4"
    Public Const EventsId As String = "2b3cfc56-fc4f-4650-9822-50414ded1587"

    ''' <summary>
    '''   将该类注册为 ArcMap 命令。
    ''' </summary>
    <ComRegisterFunctionAttribute(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        '  注册 ArcMap 命令。
        ArcMapRegistration(registerType)

    End Sub
    ''' <summary>
    '''   注销 ArcMap 命令。
    ''' </summary>
    <ComUnregisterFunctionAttribute(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        '  注销 ArcMap 命令。
        ArcMapUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' Builds the command key by putting the type's GUID into the format held in resource 1, the
    ''' same way the unregistration below does, so that unregistering removes the exact key that
    ''' registering added.
    ''' </summary>
    Private Shared Sub ArcMapRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcMapUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' Holds the last result of the Enabled getter, and OnCreate copies it into the base class.
    ''' </summary>
    Private m_enabled As Boolean
    Private m_refreshState As String
    Private m_pActiveView As IActiveView
    ''' <summary>
    ''' Declared WithEvents, so assigning a map here in OnClick is what wires up the AfterDraw
    ''' handler. Until then no draw events reach this class.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map
    Private m_pDisplayTransformation As IDisplayTransformation
    Private m_pScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' OnMouseMove stores the most recent pointer position here, in screen pixels.
    ''' </summary>
    Private m_MouseX As Integer
    Private m_MouseY As Integer
    Private JJJJJ_Draw As Boolean


    ''' <summary>
    ''' Default constructor
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
        '1.设置工具所属的 分类
        MyBase.m_category = ResourceStrings.GetString(71)
        '2.设置工具的Caption，也就是工具的标题
        MyBase.m_caption = ResourceStrings.GetString(6438)

        '3.设置工具的消息
        MyBase.m_message = ResourceStrings.GetString(6519)

        '4.设置工具的提示
        MyBase.m_toolTip = ResourceStrings.GetString(6519)

        '5.设置工具的名称
        MyBase.m_name = ResourceStrings.GetString(6739)
        '6.设置帮助文件ID
        MyBase.m_helpID = 1056
        '7.设置帮助文件
        MyBase.m_helpFile = MapSession.HelpFilePath
        '8.设置具有透明色的256色的位图，该位图将添加到菜单中或工具条上，图标大小是16 X 16
        MyBase.m_bitmap = ImageResources.b_rect_g1
        '9.设置工具的鼠标指针
        Try
            ' Loads the custom cursor from embedded image bytes. If loading fails, the exception
            ' is swallowed and m_cursor is left unset, so construction still succeeds.
            Dim oStream As New System.IO.MemoryStream(ImageResources.Select_Rect_ET)
            m_cursor = New System.Windows.Forms.Cursor(oStream)
        Catch ex As Exception
        End Try

    End Sub

#Region "重载事件"

    Public Overrides Sub OnCreate(ByVal hook As Object)
        '在此处获取有效的Hook对象
        Try
            ' A null hook returns at once and leaves the base enabled flag as it was.
            If hook Is Nothing Then Exit Sub
            ' Only an ArcMap application host is kept in MapSession.MxApplication, which OnClick
            ' and OnMouseDown read later. Any other host disables the tool.
            If TypeOf hook Is IMxApplication Then
                MapSession.MxApplication = hook
                'b - 在其他情况下，工具是可用的
                MyBase.m_enabled = m_enabled
            Else
                MyBase.m_enabled = False

            End If

        Catch ex As Exception
            ' A failure here is reported in a message box titled with the category resource, and
            ' the tool stays created.
            MsgBox(Err.Description, vbOKOnly, ResourceStrings.GetString(71))
            Exit Sub
        End Try
    End Sub

#Region "属性过程"
    ''' <summary>
    ''' The framework polls this getter, so the value is recomputed every time. An empty or blank
    ''' search-centre text gives False. Text that names no loaded layer also gives False. Otherwise
    ''' the result comes from the license check with resource 4537 on that layer.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            'Returns whether the control is enabled or disabled
            If Len(Trim(MapSession.Session.ET_Search_Centre.Text)) > 0 Then

                Dim ET_Path As String = Trim(MapSession.Session.ET_Search_Centre.Text)
                Dim pFeatureLayer As IFeatureLayer = GeoHelper.ETGetLayerByName(ET_Path)
                If pFeatureLayer Is Nothing Then
                    m_enabled = False
                    ' Exit Property leaves the getter with the property's default value, which is
                    ' False, matching m_enabled.
                    Exit Property
                End If
                m_enabled = GeoHelper.CheckLicense(ResourceStrings.GetString(4537), pFeatureLayer)
            Else
                m_enabled = False
            End If

            Return m_enabled

        End Get
    End Property
#End Region

#End Region

#Region "事件"

    ''' <summary>
    ''' 当地图执行Refresh方法之后，事件就会被触发 ，在事件中重画自定义的图形，并不能保证能够同时在一个视图显示参照和编辑的图形
    ''' </summary>
    ''' <param name="Display"></param>
    ''' <param name="Phase"></param>
    ''' <remarks></remarks>
    Private Sub m_pActiveViewEvents_AfterDraw(ByVal Display As ESRI.ArcGIS.Display.IDisplay, ByVal Phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        ' This handler runs only after OnClick has assigned the events map, so m_pActiveView has
        ' already been set by then.
        Try

            ' A refresh is requested only while m_refreshState holds resource 94. The value is then
            ' switched to resource 101, so the draws that follow do not keep requesting refreshes.
            If m_refreshState = ResourceStrings.GetString(94) Then
                m_pActiveView.Refresh()
                m_refreshState = ResourceStrings.GetString(101)
            End If

        Catch ex As Exception
            ' The error text is pieced together from resource fragments placed around the error
            ' number, description and source.
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698), MsgBoxStyle.OkOnly)

        End Try


    End Sub
    ''' <summary>
    ''' Runs when the tool is picked and captures the current focus map, its display transformation
    ''' and its screen display. Picking the tool again rebinds the handler to whatever map has focus
    ''' at that moment.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pApplicationEdit As IApplication
        Dim pDocumentEdit As IMxDocument

        pApplicationEdit = MapSession.MxApplication
        pDocumentEdit = pApplicationEdit.Document
        m_pActiveView = pDocumentEdit.FocusMap
        m_pDisplayTransformation = m_pActiveView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = pDocumentEdit.FocusMap
        m_pScreenDisplay = m_pActiveView.ScreenDisplay
    End Sub
    ''' <summary>
    ''' 键盘
    ''' </summary>
    ''' <param name="keyCode"></param>
    ''' <param name="shift"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Try
            ' F2 opens the help topic named by resource 6015. Any exception from the help call is
            ' swallowed.
            If keyCode = Keys.F2 Then
                Dim i As String = ResourceStrings.GetString(6015)
                MapSession.ET_ShowHelp(0, i)
            End If
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' 键盘还没准备好
    ''' </summary>
    ''' <param name="keyCode"></param>
    ''' <param name="shift"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim bResult As Boolean
        Dim featureCount As Integer
        Dim pIActiveView As ESRI.ArcGIS.Carto.IActiveView
        Dim pBoundEnvelope As ESRI.ArcGIS.Geometry.IEnvelope
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim plFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pIGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pSpaRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pMap As ESRI.ArcGIS.Carto.IMap
        Dim pcursor2 As IMouseCursor
        Dim pMxDoc As IMxDocument = Nothing
        pMap = Nothing
        pFeatureCursor = Nothing
        Dim pInvalidArea As ESRI.ArcGIS.Geodatabase.IInvalidArea
        Dim pRubberEnvelope As IRubberBand
        Dim pApplication As IApplication
        Dim pArea As IArea
        Dim ET_Path As String
        Dim ET_Path_Buffer As String
        Try
            ' The runner is created on first use and then shared through MapSession by every later
            ' click.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New TGTEGenFunRunClass
            End If
            pRubberEnvelope = New RubberEnvelope

            JJJJJ_Draw = True

            pApplication = MapSession.MxApplication
            pMxDoc = pApplication.Document '得到地图文档
            pMap = pMxDoc.FocusMap


            pIActiveView = pMap
            ET_Path = Trim(MapSession.Session.ET_Search_Centre.Text) '取得目标图层的路径
            ' Unlike the layer name above, this text is passed on exactly as typed, without
            ' trimming.
            ET_Path_Buffer = MapSession.Session.ET_Search_Data.Text '取得目标缓冲图层的地理处理缓存数据
            plFeatureLayer = GeoHelper.ETGetLayerByName(ET_Path)

            If plFeatureLayer Is Nothing Then
                Exit Sub
            End If
            pFeatureClass = plFeatureLayer.FeatureClass '要素类

            If pFeatureClass Is Nothing Then
                Exit Sub
            End If

            pIGeoDataset = pFeatureClass
            pSpaRef = pIGeoDataset.SpatialReference

            ' TrackNew blocks while the user drags and returns the envelope in map coordinates. It
            ' returns Nothing when no rectangle is produced, which ends the click without any
            ' work.
            pBoundEnvelope = pRubberEnvelope.TrackNew(pIActiveView.ScreenDisplay, Nothing)

            If pBoundEnvelope Is Nothing Then Exit Sub
            '如果地图的投影和沈寂的层的投影不一致，就必须先将地图的矩形投影到相同的投影之后再执行要素类的选择要素

            pBoundEnvelope.SpatialReference = pMap.SpatialReference
            ' The envelope is first tagged with the map's spatial reference so that Project has a
            ' source to convert from. For example, a map in one projected system and a layer in a
            ' geographic one would otherwise compare coordinates in different units.
            pBoundEnvelope.Project(pSpaRef)

            ' CountFeatures receives the same envelope, feature class, reference and resource 266
            ' argument as GetFeatureCursor below. A zero or negative count stops the click before
            ' any cursor is opened or the runner is called.
            featureCount = GeoHelper.CountFeatures(pBoundEnvelope, pFeatureClass, pSpaRef, ResourceStrings.GetString(266))
            If featureCount <= 0 Then
                Exit Sub
            End If


            pArea = pBoundEnvelope


            pFeatureCursor = GeoHelper.GetFeatureCursor(pBoundEnvelope, pFeatureClass, pSpaRef, ResourceStrings.GetString(266), ResourceStrings.GetString(474))


            ' Switches the mouse cursor with SetCursor(2) just before handing the work to the
            ' runner.
            pcursor2 = New MouseCursor
            pcursor2.SetCursor(2)

            ' The runner receives the feature cursor, the search-data text, the feature count and
            ' the application cast to AppRef.
            bResult = MapSession.GenFunRunner.ET_BoundingRectangleGraphics(pFeatureCursor, ET_Path_Buffer, featureCount, CType(MapSession.MxApplication, AppRef))
        Catch ex As Exception
            Dim n As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(1275), MsgBoxStyle.OkOnly)

        Finally
            ' Finally also runs after each early Exit Sub inside the Try, so the document, map and
            ' cursor COM references are released on every path. The assignments to Nothing below
            ' only drop the .NET references.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pFeatureCursor)

            pIActiveView = Nothing 'COM 对象 
            pBoundEnvelope = Nothing 'COM 对象
            pRubberEnvelope = Nothing
            plFeatureLayer = Nothing
            pFeatureClass = Nothing
            pSpaRef = Nothing
            pInvalidArea = Nothing
            pcursor2 = Nothing
            pIGeoDataset = Nothing

        End Try
    End Sub
    ''' <summary>
    ''' Only records the pointer position; nothing is drawn here.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            m_MouseX = X
            m_MouseY = Y
        Catch ex As Exception
            Dim i As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4808), MsgBoxStyle.OkOnly)

        End Try

    End Sub

    ''' <summary>
    ''' Left empty because the whole drag is handled inside OnMouseDown by TrackNew.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)


    End Sub

#End Region
End Class

End Namespace
