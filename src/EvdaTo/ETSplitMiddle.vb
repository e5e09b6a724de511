' Implements an ArcMap editing tool. On a mouse press it finds the single feature of the editor's
' current layer under the cursor and passes it to MapSession.GenFunRunner.ET_SplitInPoint2 inside
' one edit operation, along with the projected click point and a tolerance. OnCreate and the
' editor's start and stop editing events keep m_bEnabled in step with
' GeoHelper.ETIsEditStateEnable, and Enabled reports that flag. OnClick caches the focus map's
' view objects and hooks its AfterDraw event, and OnKeyUp relies on that cache. OnMouseMove
' records the pointer position that OnKeyUp zooms around.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Display
Imports Support

Namespace EvdaTo
''' <summary>
''' The three GUID constants and the ProgId give the class its COM identity, so ArcMap can create it
''' from the registered command category.
''' </summary>
<ComClass(ETSplitMiddle.ClassId, ETSplitMiddle.InterfaceId, ETSplitMiddle.EventsId), _
ProgId("RenveTia10.ETSplitMiddle")> _
Public NotInheritable Class ETSplitMiddle
   Inherits BaseTool

    '
    ' 组件GUID
    '
    Public Const ClassId As String = "a0ff654d-0dee-4893-86fb-b44ffff00bd2"
    Public Const InterfaceId As String = "5ed512e0-2fb3-497f-b9bf-b90bea3483cd"
    Public Const EventsId As String = "671d0fd7-db0e-42a2-80a4-b33897937edf"

    '
    ' 全局内部变量
    '
    Private m_pEditor As IEditor

    ''' <summary>
    ''' Assigning the editor here in OnCreate attaches OnStartEditing and OnStopEditing; until then
    ''' those handlers never fire.
    ''' </summary>
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    ''' <summary>
    ''' OnClick assigns the focus map here, which connects OnAfterDraw; a later click on another
    ''' focus map moves the handler to that map.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map

    ''' <summary>
    ''' Backs Enabled and stays False until OnCreate or an edit-session event computes it.
    ''' </summary>
    Private m_bEnabled As Boolean
    ''' <summary>
    ''' OnAfterDraw compares this against one resource string and then overwrites it with another,
    ''' so its refresh runs once per entry into that state.
    ''' </summary>
    Private m_sState As String

    ''' <summary>
    ''' Filled by OnClick; OnKeyUp reads m_pDisplayTrans, so it depends on OnClick having run first.
    ''' </summary>
    Private m_pActiveView As IActiveView
    Private m_pDisplayTrans As IDisplayTransformation
    Private m_pScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' Last pointer position in screen pixels, written by OnMouseMove and read by OnKeyUp.
    ''' </summary>
    Private m_lastX As Integer
    Private m_lastY As Integer
    Private m_bMouseDown As Boolean
    '
    Public Sub New()
        '
        '  Base class constructor will set enabled = true, name, caption, etc.
        '
        MyBase.New()
        ' Each text comes from ResourceStrings by numeric key, so changing a key changes what
        ' ArcMap shows for the tool.
        MyBase.m_category = ResourceStrings.GetString(71) 'localizable text
        MyBase.m_caption = ResourceStrings.GetString(55602) 'localizable text 
        MyBase.m_message = ResourceStrings.GetString(55633) 'localizable text 
        MyBase.m_toolTip = ResourceStrings.GetString(55678) 'localizable text 
        MyBase.m_name = ResourceStrings.GetString(56008) 'unique id, non-localizable (e.g. "MyCategory_MyTool")
        MyBase.m_helpID = 1009
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.split_middle

        ' The cursor is built from an embedded image stream; a failure is swallowed so
        ' construction still succeeds and the default cursor stays.
        Try
            Me.m_cursor = New System.Windows.Forms.Cursor(New System.IO.MemoryStream(ImageResources.sel_new1))
        Catch exc As Exception
        End Try
    End Sub

#Region "COM注册函数"
    ''' <summary>
    ''' Register function for the class. You must not call this function directly. 
    ''' Registering with regasm should create the following key in the registry: HKCR\CLSID\{your guid}\Programmable
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Overloads Public Shared Sub RegisterFunction(ByVal registerType As Type)
        RegisterInCategory(registerType)
    End Sub

    ''' <summary>
    ''' Unregister function for the class. You must not call this function directly. 
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)> _
    Overloads Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        UnregisterFromCategory(registerType)
    End Sub

    ''' <summary>
    ''' Register and unregister both format the same resource string with the class GUID, so they
    ''' build an identical category key.
    ''' </summary>
    Private Shared Sub RegisterInCategory(ByVal registerType As Type)
        Dim regKey As String
        regKey = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub UnregisterFromCategory(ByVal registerType As Type)
        Dim regKey As String
        regKey = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                ' Only an IMxApplication hook can enable the tool; any other non-null hook
                ' disables it.
                If TypeOf (hook) Is IMxApplication Then
                    MapSession.MxApplication = hook
                    Me.m_pEditor = EditorAccess.GetEditor()
                    m_pEditorEvents = m_pEditor
                    ' Outside an edit session m_bEnabled keeps its current value (False on a fresh
                    ' instance) until OnStartEditing recomputes it.
                    If Me.m_pEditor.EditState = esriEditState.esriStateEditing Then
                        Me.m_bEnabled = GeoHelper.ETIsEditStateEnable(ResourceStrings.GetString(3078))
                    End If
                    MyBase.m_enabled = Me.m_bEnabled
                Else
                    MyBase.m_enabled = False
                End If
            End If
        Catch ex As Exception
            MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try

    End Sub

    ''' <summary>
    ''' Returns the cached flag rather than asking the editor, so it changes only when OnCreate or
    ''' the edit events update m_bEnabled.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return Me.m_bEnabled
        End Get
    End Property

    Private Sub OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Try
            Me.m_bEnabled = GeoHelper.ETIsEditStateEnable(ResourceStrings.GetString(3078))
        Catch
            ' A failed check on start leaves the tool disabled before the error number,
            ' description and source are reported.
            Me.m_bEnabled = False
            Dim out As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546))
        End Try
    End Sub

    Private Sub OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        Try
            ' Unlike OnStartEditing, a failure here leaves m_bEnabled at its previous value.
            Me.m_bEnabled = GeoHelper.ETIsEditStateEnable(ResourceStrings.GetString(3078))
        Catch
            Dim out As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629))
        End Try

    End Sub

    Private Sub OnAfterDraw(ByVal display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            ' After a refresh the state moves to a different string, so later AfterDraw events,
            ' including those the refresh causes, skip this branch.
            If Me.m_sState = ResourceStrings.GetString(94) Then
                Me.m_pActiveView.Refresh()
                Me.m_sState = ResourceStrings.GetString(101)
            End If
        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698))
        End Try

    End Sub

    ''' <summary>
    ''' Runs when the tool is chosen and re-caches the view objects, so each click tracks the map
    ''' that currently has focus.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim OrgFocusMap As IApplication
        OrgFocusMap = CType(MapSession.MxApplication, IApplication)
        Dim pDoc As IMxDocument
        pDoc = CType(OrgFocusMap.Document, IMxDocument)
        Me.m_pActiveView = CType(pDoc.FocusMap, IActiveView)
        Me.m_pDisplayTrans = Me.m_pActiveView.ScreenDisplay.DisplayTransformation
        Me.m_pActiveViewEvents = CType(pDoc.FocusMap, ESRI.ArcGIS.Carto.Map)
        Me.m_pScreenDisplay = Me.m_pActiveView.ScreenDisplay
    End Sub

    ''' <summary>
    ''' Returning True reports the right-click as handled, so the framework shows no default context
    ''' menu.
    ''' </summary>
    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        Return True
    End Function

    'Occurs when a key is released.
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Try
            Dim pPoint As IPoint
            ' Uses the position saved by OnMouseMove. With asRatio True, Expand multiplies width
            ' and height by 1.1 about the centre, so a 0 by 0 point envelope stays 0 by 0.
            pPoint = Me.m_pDisplayTrans.ToMapPoint(Me.m_lastX, Me.m_lastY)
            Dim pEnv As IEnvelope
            pEnv = pPoint.Envelope
            pEnv.Expand(1.1, 1.1, True)

            ' Only S zooms; any other key still builds the envelope but leaves it unused.
            If keyCode = Keys.S Then
                Call MapHelpers.ETZoom2Shape(pEnv)
            End If
        Catch
            Dim out As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.GetString(106))
        End Try
    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pEditor As IEditor
        Dim bOpStarted As Boolean = False
        Dim pMxDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pFeatClass As IFeatureClass = Nothing
        Dim pFeatCur As IFeatureCursor = Nothing
        Dim pActiveView As IActiveView
        Dim pEditLayers As IEditLayers
        Dim pEnvelop As IEnvelope
        Dim pDisplayFb As IRubberBand
        Dim pFeaLayer As IFeatureLayer
        Dim pGeoDataSet As IGeoDataset
        Dim pSpRefTarget As ISpatialReference
        Dim BackDraw As IInvalidArea
        Dim aMouseCurser As IMouseCursor
        Try
            ' The runner is created on the first press and kept in MapSession for every later
            ' call.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass()
            End If
            pEditor = EditorAccess.GetEditor()
            Me.m_bMouseDown = True
            Dim pApp As IApplication
            pApp = CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.IApplication)
            pMxDoc = pApp.Document
            pMap = pMxDoc.FocusMap
            Dim pSpRef As ISpatialReference
            pSpRef = pMap.SpatialReference
            pActiveView = pMap
            pEditLayers = m_pEditor

            Dim aFuzzy As Double
            ' A setting of 0 or below, for example 0 or -1, falls back to a snap distance derived
            ' from the current layer's feature class.
            aFuzzy = SettingsAccessor.Settings.Fuzzy
            If aFuzzy <= 0 Then
                aFuzzy = MapHelpers.ETGetSnapDistance(pEditLayers.CurrentLayer.FeatureClass)
            End If

            Dim pPoint As IPoint
            pPoint = pActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            pEnvelop = pPoint.Envelope
            ' With asRatio False the search tolerance is added on each side of the click point,
            ' giving the hit-test box.
            pEnvelop.Expand(pMxDoc.SearchTolerance, pMxDoc.SearchTolerance, False)

            pEditLayers = m_pEditor
            pFeaLayer = pEditLayers.CurrentLayer
            pFeatClass = pFeaLayer.FeatureClass
            pGeoDataSet = pFeatClass
            pSpRefTarget = pGeoDataSet.SpatialReference
            ' The envelope is tagged with the map's reference so Project has a known source when
            ' it converts to the layer's reference.
            pEnvelop.SpatialReference = pSpRef
            ' ETGetFuzzy receives the click point while it is still in map coordinates, together
            ' with both references.
            aFuzzy = MapHelpers.ETGetFuzzy(pPoint, aFuzzy, pSpRefTarget, pSpRef)

            pEnvelop.Project(pSpRefTarget)

            Dim nInom As Integer
            nInom = GeoHelper.CountFeatures(pEnvelop, pFeatClass, pSpRefTarget, ResourceStrings.GetString(266))
            ' Exactly one hit is required; zero or several hits beep and leave before any
            ' operation starts, so nothing needs aborting.
            If nInom <> 1 Then
                Beep()
                Exit Sub
            End If
            ' The point gets the same reprojection as the envelope, so it is in the layer's
            ' coordinates when passed on.
            pPoint.SpatialReference = pSpRef
            pPoint.Project(pSpRefTarget)

            BackDraw = New InvalidAreaClass
            ' BackDraw is bound to the editor's display, handed to the call, then invalidated
            ' across all screen caches afterwards.
            BackDraw.Display = m_pEditor.Display

            Dim IfAddxy As Boolean
            IfAddxy = SettingsAccessor.Settings.AddressOver

            ' bOpStarted is set only after StartOperation succeeds and cleared right after
            ' StopOperation, so the Catch aborts just an open operation and never a committed one,
            ' for example if the table refresh then fails.
            m_pEditor.StartOperation()
            bOpStarted = True
            ' The cursor uses the same envelope, layer and reference as the count above, so it
            ' should return the single feature that was counted.
            pFeatCur = GeoHelper.GetFeatureCursor(pEnvelop, pFeatClass, pSpRefTarget, ResourceStrings.GetString(266), ResourceStrings.GetString(287))

            aMouseCurser = New MouseCursorClass()
            aMouseCurser.SetCursor(2)

            Dim pSpRefFrom As IEnvelope = Nothing
            Dim pAppref As AppRef
            pAppref = CType(MapSession.MxApplication, AppRef)
            Dim dAngle As Double = 0

            ' pSpRefFrom is Nothing and dAngle is 0 on entry; the settings flag IfAddxy and the
            ' tolerance are passed through unchanged.
            Dim b As Boolean = MapSession.GenFunRunner.ET_SplitInPoint2(pFeaLayer, pFeatCur, _
            pPoint, BackDraw, _
            ResourceStrings.GetString(55558), _
            aFuzzy, _
            pSpRefTarget, _
            pSpRef, _
            pSpRefFrom, _
            pAppref, _
            IfAddxy, dAngle)
            BackDraw.Invalidate(CShort(esriScreenCache.esriAllScreenCaches))
            m_pEditor.StopOperation(ResourceStrings.GetString(55571))
            bOpStarted = False
            ' Runs only after the operation is committed.
            TableRefresher.ET_RefreshTable(pFeaLayer)

        Catch
            If bOpStarted Then m_pEditor.AbortOperation()
            Dim out As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4765))
        Finally
            ' Finally runs on every exit, including the early Exit Sub for a wrong hit count. It
            ' releases the document, map and cursor through ETReleaseObject and only clears the
            ' other references.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pFeatCur)
            pEditor = Nothing
            pActiveView = Nothing
            pEnvelop = Nothing
            pDisplayFb = Nothing
            pEditLayers = Nothing
            pFeaLayer = Nothing
            pFeatClass = Nothing
            pSpRefTarget = Nothing
            BackDraw = Nothing
            aMouseCurser = Nothing
            pGeoDataSet = Nothing
        End Try
    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            ' Only the position is stored; no drawing or hit test happens on movement.
            Me.m_lastX = X
            Me.m_lastY = Y
        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4808))
        End Try

    End Sub

    ''' <summary>
    ''' The whole edit happens on the press, so releasing the button does nothing.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub
End Class
End Namespace
