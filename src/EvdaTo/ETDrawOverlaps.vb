' An ArcMap tool that lets the user drag a rectangle on the map and draws the overlaps found among
' the current edit layer's features inside it. The tool's enabled state comes from a license check
' that runs when a new document opens and when editing starts. OnClick must run before
' OnMouseDown, because it caches the screen display and display transformation that the mouse
' handler uses. OnMouseDown then tracks the rectangle, projects it into the layer's spatial
' reference, and counts the features inside it. It builds a fill symbol from the settings and
' passes everything to the shared GenFunRunner, which does the drawing.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Catalogui

Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor
Imports Microsoft.Win32

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.reflection
Imports Support

Namespace EvdaTo
<ComClass(ETDrawOverlaps.ClassId, ETDrawOverlaps.InterfaceId, ETDrawOverlaps.EventsId), _
ProgId("RenveTia10.ETDrawOverlaps")> _
Public NotInheritable Class ETDrawOverlaps
    Inherits BaseTool

#Region "GUID"
    ''' <summary>
    ''' These GUIDs identify the COM class and its interfaces, so changing them breaks any existing
    ''' registration that refers to this tool.
    ''' </summary>
    Public Const ClassId As String = "675c84e4-6797-40c4-83bc-46f04fbee4fe"
    Public Const InterfaceId As String = "11245c19-b19d-4d18-8e62-e543556cfd55"
    Public Const EventsId As String = "6d20be02-3618-40b0-a5d6-3ea13bb513c5"
#End Region

#Region "Declare"
    '基本工具
    Private g_pEditor As IEditor

    '事件
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' This field is assigned in OnClick, which connects the focus map's AfterDraw event to
    ''' ActiveViewDrawn, and reassigning it moves that handler to the new map.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map
    ''' <summary>
    ''' m_enabled starts False and is set only by RefreshEnabled and RecheckEnabled, so the tool
    ''' stays disabled until one of their events has fired.
    ''' </summary>
    Private m_enabled As Boolean
    Private m_refreshState As String
    Private m_pActiveView As IActiveView
    ''' <summary>
    ''' Both m_pDisplayTrans and m_pScreneDisplay are filled in OnClick. If OnMouseDown runs first
    ''' they are Nothing, so the resulting exception is caught and reported.
    ''' </summary>
    Private m_pDisplayTrans As IDisplayTransformation
    Private m_pScreneDisplay As IScreenDisplay
    Private m_curX As Integer
    Private m_curY As Integer
    Private m_bPanning As Boolean
#End Region

#Region "自定义方法"

    ''' <summary>
    ''' Each constructed tool adds a weak reference to itself under a lock, so the list does not
    ''' keep instances alive, and nothing shown here removes entries from it.
    ''' </summary>
    Private Shared s_instances As List(Of WeakReference) = New System.Collections.Generic.List(Of WeakReference)()
    Public Sub New()
        SyncLock ETDrawOverlaps.s_instances
            ETDrawOverlaps.s_instances.Add(New WeakReference(Me))
        End SyncLock

        ' The category, caption, message and tooltip are looked up in the resource table rather
        ' than written inline.
        MyBase.m_category = ResourceStrings.GetString(71)
        MyBase.m_caption = ResourceStrings.GetString(38439)
        MyBase.m_message = ResourceStrings.GetString(38466)
        MyBase.m_toolTip = ResourceStrings.GetString(38466)
        MyBase.m_name = ResourceStrings.GetString(38662)           'unique id, non-localizable
        MyBase.m_helpID = 1018
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.draw_overlaps1

        ' The custom cursor is read from an embedded image, and any failure is swallowed, so the
        ' tool keeps its default cursor.
        Try
            Dim strm As IO.MemoryStream = New IO.MemoryStream(ImageResources.Select_Rect_ET)
            m_cursor = New System.Windows.Forms.Cursor(strm)
        Catch e As Exception
        End Try
    End Sub
#Region "COM注册函数"
    ''' <summary>
    ''' The registration methods are called during COM registration and unregistration and are
    ''' hidden from COM clients themselves.
    ''' </summary>
    <ComVisible(False), ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub
    <ComVisible(False), ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The class GUID is formatted into a resource template to build the key for the ArcMap
        ' command category, and unregistration builds the same key so it removes exactly what was
        ' added.
        Dim _strTemp As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(_strTemp)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim _strTemp As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(_strTemp)
    End Sub
#End Region

#End Region

#Region "自定义属性"
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If hook Is Nothing Then Return
            If TypeOf hook Is IMxApplication Then
                MapSession.MxApplication = CType(hook, IMxApplication)
                g_pEditor = EditorAccess.GetEditor() '隐含的Editor位于Common中
                m_pEditorEvents = CType(g_pEditor, Editor)
                ' Each NewDocument event reruns the license check, so the enabled state is
                ' re-evaluated per document.
                AddHandler CType(CType(hook, IApplication).Document, IDocumentEvents_Event).NewDocument, AddressOf RefreshEnabled
                ' At this point m_enabled still holds whatever the last check produced, which is
                ' False if no check has run, and the Enabled property reads m_enabled directly in
                ' any case.
                MyBase.m_enabled = m_enabled
            Else
                MyBase.m_enabled = False
            End If
        Catch ex As Exception
            Dim result = MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try
    End Sub


    Public Overrides ReadOnly Property Enabled() As Boolean
        Get

            Return m_enabled

        End Get
    End Property

    ''' <summary>
    ''' If the license check throws, this method disables the tool before showing the error, whereas
    ''' RecheckEnabled leaves m_enabled unchanged on failure.
    ''' </summary>
    Private Sub RefreshEnabled()
        Try
            m_enabled = GeoHelper.CheckLicense(ResourceStrings.GetString(2053), False, False)
        Catch ex As Exception
            m_enabled = False
            Dim result = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546))
        End Try
    End Sub

    Private Sub RecheckEnabled() Handles m_pEditorEvents.OnStartEditing
        Try
            m_enabled = GeoHelper.CheckLicense(ResourceStrings.GetString(2053), False, False)
        Catch ex As Exception
            Dim result = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629))
        End Try
    End Sub
#End Region

#Region "自定义事件"

    ''' <summary>
    ''' This handler runs after each draw phase. When the state matches the marker string it
    ''' refreshes the view once and then changes the state, so the draws that the refresh causes do
    ''' not trigger another refresh.
    ''' </summary>
    Private Sub ActiveViewDrawn(ByVal Display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            If m_refreshState = ResourceStrings.GetString(94) Then
                m_pActiveView.Refresh()
                m_refreshState = ResourceStrings.GetString(101)
            End If
        Catch ex As Exception
            Dim result = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698))
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Activating the tool caches the focus map's view, its display transformation and its screen
    ''' display, and subscribes to that map's draw events.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pApp As IApplication
        Dim pDoc As IMxDocument
        pApp = MapSession.MxApplication
        pDoc = pApp.Document

        m_pActiveView = pDoc.FocusMap
        m_pDisplayTrans = m_pActiveView.ScreenDisplay.DisplayTransformation

        m_pActiveViewEvents = pDoc.FocusMap

        m_pScreneDisplay = m_pActiveView.ScreenDisplay
    End Sub

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        ' nEditState records how far the method got (11, 2, 31, 313 to 317), and the error message
        ' appends it to locate the failing step.
        Dim nEditState As Long
        Dim featureCount As Integer
        Dim pActiveView As IActiveView
        Dim mEditLayers As IEditLayers
        Dim mEditor As IEditor
        Dim pEnvelope As IEnvelope
        Dim mFeatureClass As IFeatureClass
        Dim mFeatureLayer As IFeatureLayer
        Dim mDataset As IGeoDataset
        Dim mSpaRefTarget As ISpatialReference
        Dim m_pMap As IMap
        Dim m_pCursor As IMouseCursor
        Dim mxdoc As IMxDocument = Nothing
        m_pMap = Nothing
        Dim pInvalidArea As ESRI.ArcGIS.Geodatabase.IInvalidArea
        Dim pRubberBand As IRubberBand = New RubberEnvelope
        Try
            ' The runner is created lazily and stored in MapSession, so later clicks and other
            ' tools reuse the same instance.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If

            mEditor = EditorAccess.GetEditor()

            '创建套索
            pRubberBand = New RubberEnvelope
            ' TrackNew lets the user drag the rectangle on the cached screen display and returns
            ' it in map coordinates. If it returns Nothing, the method ends without drawing.
            pEnvelope = CType(pRubberBand.TrackNew(m_pScreneDisplay, Nothing), IEnvelope)

            nEditState = 11
            If pEnvelope Is Nothing Then
                Return
            End If

            Dim g_pApp As IApplication = MapSession.MxApplication
            mxdoc = g_pApp.Document
            m_pMap = mxdoc.FocusMap
            ' The editor is read through IEditLayers to get the current target layer. With no
            ' current layer, the next line throws and the error reports step 11.
            mEditLayers = g_pEditor
            mFeatureLayer = mEditLayers.CurrentLayer

            mFeatureClass = mFeatureLayer.FeatureClass

            nEditState = 2
            mDataset = mFeatureClass
            mSpaRefTarget = mDataset.SpatialReference

            ' The envelope is given the map's spatial reference first so that Project knows the
            ' source coordinates before converting them to the layer's.
            pEnvelope.SpatialReference = m_pMap.SpatialReference
            pEnvelope.Project(mSpaRefTarget)

            ' The count is also passed on to ET_DrawOverlaps.
            featureCount = GeoHelper.CountFeatures(pEnvelope, mFeatureClass, mSpaRefTarget, ResourceStrings.GetString(266))
            ' A feature count of zero or below ends the tool silently with nothing drawn.
            If featureCount <= 0 Then
                Return
            End If

            nEditState = 31
            Dim lfOutlineWidth As Double
            lfOutlineWidth = SettingsAccessor.Settings.OverOutlineWidth

            nEditState = 313
            Dim stDeviceFrame As ESRI.ArcGIS.Display.tagRECT
            Dim lnDeviceWidth As Long
            Dim pEnv2 As IEnvelope
            Dim lfVisibleWidth As Double
            Dim lfScreen As Double

            ' With a reference scale set, the width is compared to map units per device pixel. For
            ' example, a visible width of 500 over a device frame 1000 wide gives 0.5, so a
            ' configured width of 0.3 becomes 0.55, while a width of 0.8 is kept.
            If mxdoc.FocusMap.ReferenceScale > 0 Then
                stDeviceFrame = m_pDisplayTrans.DeviceFrame
                lnDeviceWidth = stDeviceFrame.right - stDeviceFrame.left
                pEnv2 = m_pDisplayTrans.VisibleBounds
                lfVisibleWidth = pEnv2.Width
                lfScreen = lfVisibleWidth / lnDeviceWidth


                If lfOutlineWidth < lfScreen Then
                    lfOutlineWidth = lfScreen * 1.1  '缩小后线变粗，使得比例尺缩小后把线看的清楚
                End If
            End If

            nEditState = 314
            Dim pRgbColor As IRgbColor
            pRgbColor = New RgbColor
            nEditState = 315
            ' The outline color and fill color each come from their own R, G and B settings, and
            ' the outline symbol becomes the fill symbol's Outline.
            pRgbColor.Red = SettingsAccessor.Settings.OverOutColor.R
            pRgbColor.Green = SettingsAccessor.Settings.OverOutColor.G
            pRgbColor.Blue = SettingsAccessor.Settings.OverOutColor.B

            Dim pLineSymbol As ISimpleLineSymbol
            pLineSymbol = New SimpleLineSymbol
            pLineSymbol.Color = pRgbColor
            pLineSymbol.Width = lfOutlineWidth

            nEditState = 316
            Dim pFillColor As IRgbColor
            pFillColor = New RgbColor
            pFillColor.Red = SettingsAccessor.Settings.OverFillColor.R
            pFillColor.Green = SettingsAccessor.Settings.OverFillColor.G
            pFillColor.Blue = SettingsAccessor.Settings.OverFillColor.B

            Dim pLineFillSymbol As ISimpleFillSymbol
            pLineFillSymbol = New SimpleFillSymbol
            pLineFillSymbol.Color = pFillColor
            pLineFillSymbol.Outline = pLineSymbol

            Dim bEntire As Boolean
            Dim bMapTopology As Boolean

            ' The topology path is taken only in entire mode with Map_Topology set. Every other
            ' combination goes straight to ET_DrawOverlaps.
            bEntire = MapHelpers.IsEntireMode()
            If bEntire = True Then
                bMapTopology = CBool(SettingsAccessor.Settings.Map_Topology)
            Else
                bMapTopology = False
            End If

            nEditState = 317
            ' The invalid area is bound to the editor's display and handed to ET_DrawOverlaps
            ' together with the envelope and symbol.
            pInvalidArea = New ESRI.ArcGIS.Carto.InvalidArea
            pInvalidArea.Display = mEditor.Display

            m_pCursor = New MouseCursor
            m_pCursor.SetCursor(2)


            If bEntire = True Then
                If bMapTopology = True Then
                    Dim lfVerification As Double
                    lfVerification = 1.0E-50
                    ' The topology-based drawing is tried first, and if it returns False the plain
                    ' ET_DrawOverlaps runs with the same layer, envelope and symbol.
                    If Not MapSession.GenFunRunner.ET_DrawOverlaps_Topo(mFeatureLayer, pEnvelope, lfVerification, ResourceStrings.GetString(26474), pLineFillSymbol, CType(MapSession.MxApplication, AppRef)) Then
                        Call MapSession.GenFunRunner.ET_DrawOverlaps(mFeatureLayer, featureCount, pInvalidArea, pEnvelope, pLineFillSymbol, CType(MapSession.MxApplication, AppRef))
                    End If
                Else
                    Call MapSession.GenFunRunner.ET_DrawOverlaps(mFeatureLayer, featureCount, pInvalidArea, pEnvelope, pLineFillSymbol, CType(MapSession.MxApplication, AppRef))
                End If
            Else
                Call MapSession.GenFunRunner.ET_DrawOverlaps(mFeatureLayer, featureCount, pInvalidArea, pEnvelope, pLineFillSymbol, CType(MapSession.MxApplication, AppRef))
            End If

        Catch ex As Exception
            ' The message ends with nEditState. For example, a failure while projecting the
            ' envelope reports 2.
            Dim result = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(33666) & nEditState)
        Finally
            ' The Finally block also runs on the early Returns, releasing the document and map COM
            ' references through the helper and clearing the other references.
            Call MapHelpers.ETReleaseObject(CObj(mxdoc))
            Call MapHelpers.ETReleaseObject(CObj(m_pMap))
            mEditor = Nothing
            pActiveView = Nothing
            pEnvelope = Nothing
            pRubberBand = Nothing
            mEditLayers = Nothing
            mFeatureLayer = Nothing
            mFeatureClass = Nothing
            mSpaRefTarget = Nothing
            pInvalidArea = Nothing
            m_pCursor = Nothing
            mDataset = Nothing
        End Try
    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            ' Only the last pointer position is recorded here, and nothing is drawn.
            m_curX = X
            m_curY = Y

        Catch ex As Exception
            Dim result = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4808))
        End Try
    End Sub

    ''' <summary>
    ''' The whole drag is handled by TrackNew inside OnMouseDown, so this method has nothing to do.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

End Class
End Namespace
