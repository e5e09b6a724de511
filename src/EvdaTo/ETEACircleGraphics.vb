' An ArcMap tool that lets the user drag a rectangle on the focus map. It finds the features of
' the session's chosen layer inside that rectangle and hands a cursor over them, with the
' session's field name, to the shared GenFunRunner's ET_EACircleGraphics. OnClick must run first:
' it caches the active view and display objects and subscribes to the map's AfterDraw event.
' Enabled re-checks the layer and licence on each poll. OnMouseDown does the tracking, projection,
' counting and hand-off, then releases its COM objects.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Display
Imports Support

Namespace EvdaTo
''' <summary>
''' ComClass binds the class, its interface and its events to the three GUID constants below, and
''' ProgId is the name it is registered under, so these values must not change once the tool is
''' registered.
''' </summary>
<ComClass(ETEACircleGraphics.ClassId, ETEACircleGraphics.InterfaceId, ETEACircleGraphics.EventsId)>
<ProgId("RenveTia10.ETEACircleGraphics")>
Public NotInheritable Class ETEACircleGraphics
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "类 GUID"
    Public Const ClassId = "705c8b61-bfe9-4895-83ef-d8f2f25abbe1"
    Public Const InterfaceId = "0d1e1915-acb5-4378-9b31-a8ec54c7fbab"
    Public Const EventsId = "c5d06546-dfff-43da-a1ba-630a2fc1b8fd"
#End Region

    ''' <summary>
    ''' Each constructor adds a weak reference to itself here under a lock, so instances are
    ''' recorded without being kept alive.
    ''' </summary>
    Private Shared s_instances As List(Of WeakReference) = New List(Of WeakReference)()
    ''' <summary>
    ''' Holds the result of the most recent Enabled evaluation; OnCreate copies it into m_enabled,
    ''' and it is False until Enabled has run.
    ''' </summary>
    Private mb_Enable As Boolean
    Private mbefw As Boolean  'Flag to see if we are in the drag operation
    ''' <summary>
    ''' AfterDraw compares this with string-table entry 94 and, after refreshing, sets it to entry
    ''' 101.
    ''' </summary>
    Private m_refreshState As String
    Private pGlobalActiveView As IActiveView
    ''' <summary>
    ''' Because the field is declared WithEvents, assigning it in OnClick hooks AfterDraw to that
    ''' map, and a later assignment moves the handler to the new map.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map
    Private pDispTran As IDisplayTransformation
    Private pDisplayScreen As IScreenDisplay
    ''' <summary>
    ''' Updated on every mouse move; nothing else in this class reads it.
    ''' </summary>
    Private curXPos, curYPos As Integer

    Public Sub New()
        MyBase.New()

        SyncLock s_instances
            s_instances.Add(New WeakReference(Me))
        End SyncLock
#Region "COM 注册项"
        ' All captions come from indexed string-table entries, and the message and tooltip share
        ' entry 7830.
        MyBase.m_category = ResourceStrings.g_StringTable(71)
        MyBase.m_caption = ResourceStrings.g_StringTable(7751)
        MyBase.m_message = ResourceStrings.g_StringTable(7830)
        MyBase.m_toolTip = ResourceStrings.g_StringTable(7830)
        MyBase.m_name = ResourceStrings.g_StringTable(8080)
        MyBase.m_helpID = 1056
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.eacircle_g1
        ' If the cursor image cannot be loaded, the error is swallowed and the tool keeps the base
        ' class cursor.
        Try
            Dim s As IO.MemoryStream = New IO.MemoryStream(ImageResources.Select_Rect_ET)  '小手鼠标
            Me.m_cursor = New System.Windows.Forms.Cursor(s)
        Catch ex As Exception

        End Try
#End Region
    End Sub

#Region "COM 注册处理函数"
    ''' <summary>
    ''' COM registration hooks run at assembly registration and unregistration; both delegate to
    ''' MxCommands using a key built from the type's GUID.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        MacroCommand_RegisterFunction(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        MacroCommand_UnregisterFunction(registerType)
    End Sub

    Private Shared Sub MacroCommand_RegisterFunction(ByVal registerType As Type)
        ' String-table entry 1 is a format string whose placeholder receives the registered type's
        ' GUID.
        Dim strRegKey As String = String.Format(ResourceStrings.g_StringTable(1), registerType.GUID)
        MxCommands.Register(strRegKey)
    End Sub

    Private Shared Sub MacroCommand_UnregisterFunction(ByVal registerType As Type)
        Dim strRegKey As String = String.Format(ResourceStrings.g_StringTable(1), registerType.GUID)
        MxCommands.Unregister(strRegKey)
    End Sub

#End Region

    ''' <summary>
    ''' Returns the map subscribed in OnClick, or Nothing before the first click.
    ''' </summary>
    Private ReadOnly Property MapControl() As Map
        Get
            Return m_pActiveViewEvents
        End Get
    End Property

#Region "基类重载函数"
    ''' <summary>
    ''' Records the hook as the session application only when it is an ArcMap application; a Nothing
    ''' hook leaves m_enabled unchanged.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not (hook Is Nothing) Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = hook
                    m_enabled = mb_Enable
                Else
                    m_enabled = False
                End If
            End If
        Catch ex As Exception
            ' Err.Description reflects the caught exception through the VB Err object.
            Dim response As MsgBoxResult = MsgBox(Err.Description, , ResourceStrings.g_StringTable(71))
        End Try
    End Sub

    ''' <summary>
    ''' Polled by the framework. The tool is enabled only when the layer name is non-blank, the
    ''' layer is found and GeoHelper.CheckLicense accepts it. The result is cached in mb_Enable.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Dim pLy As IFeatureLayer

            If (Len(Trim(MapSession.Session.LayerName.Text)) > 0) Then
                pLy = GeoHelper.GetFeatureLayer(Trim(MapSession.Session.LayerName.Text))
                If pLy Is Nothing Then
                    mb_Enable = False
                    Return mb_Enable
                End If

                mb_Enable = GeoHelper.CheckLicense(ResourceStrings.g_StringTable(2053), pLy)
            Else
                mb_Enable = False

            End If
            Return mb_Enable
        End Get
    End Property

    ''' <summary>
    ''' Refresh itself causes another draw, and so another AfterDraw. Switching the state from entry
    ''' 94 to entry 101 makes the refresh happen once rather than repeat.
    ''' </summary>
    Private Sub m_pActiveViewEvents_AfterDraw(ByVal Display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Dim sMsg() As String

        Try
            If m_refreshState = ResourceStrings.g_StringTable(94) Then
                pGlobalActiveView.Refresh()
                m_refreshState = ResourceStrings.g_StringTable(101)
            End If
        Catch ex As Exception
            sMsg = New String() {ResourceStrings.g_StringTable(339) & Err.Number, ResourceStrings.g_StringTable(352) & Err.Description, ResourceStrings.g_StringTable(357) & _
            Err.Source, ResourceStrings.g_StringTable(4698)}
            Dim sysmsg As MsgBoxResult = MsgBox(String.Concat(sMsg), MsgBoxStyle.OkOnly, Nothing)
            Exit Sub
        End Try

    End Sub


    ''' <summary>
    ''' Caches the focus map's view, display transformation and screen display for later events. It
    ''' must run before AfterDraw can fire, since pGlobalActiveView is Nothing until then.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pMxDoc As IMxDocument
        Dim pApp As IApplication

        ' open in ArcMap
        pApp = MapSession.MxApplication
        pMxDoc = CType(pApp.Document, IMxDocument)
        pGlobalActiveView = CType(pMxDoc.FocusMap, IActiveView)
        pDispTran = pGlobalActiveView.ScreenDisplay.DisplayTransformation
        ' This assignment is what subscribes AfterDraw to the focus map.
        m_pActiveViewEvents = pMxDoc.FocusMap

        pDisplayScreen = pGlobalActiveView.ScreenDisplay


    End Sub

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

        Try

            ' Only F2 is handled, opening the help topic named by entry 6015; errors are ignored.
            If keyCode = System.Windows.Forms.Keys.F2 Then
                Call MapSession.ET_ShowHelp(0, ResourceStrings.g_StringTable(6015))
                Exit Sub
            End If


        Catch ex As Exception
            Exit Sub

        End Try

    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim bResult As Boolean
        Dim iRowCount As Integer
        Dim pFeatureLayer As IFeatureLayer
        Dim sLyrName, sFldName As String

        Dim pMxDoc As IMxDocument = Nothing
        Dim pApp As IApplication
        Dim pActiveView As IActiveView
        Dim pEnv As IEnvelope
        Dim pFeaCls As IFeatureClass
        Dim pGDS As IGeoDataset
        Dim pSpaRef As ISpatialReference
        Dim pInvalidArea As IInvalidArea
        Dim pPArea As IArea
        Dim pFCursor As IFeatureCursor
        Dim pMap As IMap
        pMap = Nothing
        pFCursor = Nothing

        Dim pMosDisp As ESRI.ArcGIS.Display.IRubberBand
        Dim pMyCursor As ESRI.ArcGIS.Framework.IMouseCursor

        Try
            ' The runner is created lazily on first use and then shared through MapSession.
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRun

            pMosDisp = New ESRI.ArcGIS.Display.RubberEnvelope

            ' Set on every press; nothing in this class clears it.
            mbefw = True
            pApp = MapSession.MxApplication
            pMxDoc = CType(pApp.Document(), IMxDocument)
            pMap = pMxDoc.FocusMap
            pActiveView = pMap
            sLyrName = Trim(MapSession.Session.LayerName.Text)
            sFldName = MapSession.Session.FieldName.Text

            ' A missing layer or feature class ends the press silently. Finally still runs on Exit
            ' Sub, so the COM release below happens on every exit path.
            pFeatureLayer = GeoHelper.GetFeatureLayer(sLyrName)
            If pFeatureLayer Is Nothing Then
                Exit Sub
            End If
            pFeaCls = pFeatureLayer.FeatureClass
            If pFeaCls Is Nothing Then
                Exit Sub
            End If

            pGDS = pFeaCls
            pSpaRef = pGDS.SpatialReference

            ' Tracks the user's drag and returns the rectangle, or Nothing if no rectangle was
            ' produced, in which case nothing happens.
            pEnv = pMosDisp.TrackNew(pActiveView.ScreenDisplay, Nothing)
            If pEnv Is Nothing Then
                Exit Sub
            End If

            ' The envelope must carry the map's spatial reference before Project, so that it is
            ' converted into the feature class's coordinates. Otherwise the query below would
            ' compare mismatched coordinates.
            pEnv.SpatialReference = pMap.SpatialReference
            pEnv.Project(pSpaRef)

            ' Counts the features within the envelope using entry 266. A count of zero or less
            ' exits before any cursor is opened.
            iRowCount = GeoHelper.CountFeatures(pEnv, pFeaCls, pSpaRef, ResourceStrings.g_StringTable(266))

            If iRowCount <= 0 Then
                Exit Sub
            End If
            pPArea = pEnv

            ' Uses the same envelope, spatial reference and entry 266 as the count, so the cursor
            ' covers the counted set; iRowCount is passed along with it.
            pFCursor = GeoHelper.GetFeatureCursor(pEnv, pFeaCls, pSpaRef, ResourceStrings.g_StringTable(266), ResourceStrings.g_StringTable(474))
            pMyCursor = New ESRI.ArcGIS.Framework.MouseCursor
            ' Changes the mouse cursor shape before the possibly long-running call.
            pMyCursor.SetCursor(2)

            ' The Boolean result is stored in bResult but not otherwise acted on here.
            bResult = MapSession.GenFunRunner.ET_EACircleGraphics(pFCursor, sFldName, iRowCount, CType(MapSession.MxApplication, AppRef))


        Catch ex As Exception

            ' The message joins the error number, description and source with entry 1275.
            Dim sMsg() As String = New String() {ResourceStrings.g_StringTable(339) & Err.Number, ResourceStrings.g_StringTable(352) & Err.Description, ResourceStrings.g_StringTable(357) & _
            Err.Source, ResourceStrings.g_StringTable(1275)}
            MsgBox(String.Concat(sMsg))

        Finally
            ' Releases the document, map and feature cursor COM references and clears the other
            ' locals, whether the press succeeded, failed or exited early.
            Call MapHelpers.ETReleaseObject(pMxDoc)
            Call MapHelpers.ETReleaseObject(pMap)
            Call MapHelpers.ETReleaseObject(pFCursor)
            pActiveView = Nothing
            pEnv = Nothing
            pMosDisp = Nothing
            pFeatureLayer = Nothing
            pFeaCls = Nothing
            pSpaRef = Nothing
            pInvalidArea = Nothing
            pMyCursor = Nothing
            pGDS = Nothing

        End Try

    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Try

            ' Only records the pointer position; dragging is handled entirely by TrackNew in
            ' OnMouseDown.
            curXPos = X
            curYPos = Y

        Catch ex As Exception
            Dim sMsg() As String = New String() {ResourceStrings.g_StringTable(339) & Err.Number, ResourceStrings.g_StringTable(352) & Err.Description, ResourceStrings.g_StringTable(357) & _
            Err.Source, ResourceStrings.g_StringTable(4808)}
            Dim msg As MsgBoxResult = MsgBox(String.Concat(sMsg))

        End Try

    End Sub


    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub


#End Region

End Class

End Namespace
