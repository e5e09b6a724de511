' A map tool that lets the user drag a rectangle on the focus map, finds the destination layer's
' features inside it, and passes them with the vertices text to the shared GenFunRunner's
' ET_VertexGraphics routine. Enabled decides whether the tool is available by resolving the
' destination layer name and checking that layer. OnClick caches the focus map's active view,
' display transformation and screen display, and subscribes to its AfterDraw event. OnMouseDown
' looks up the document, map and layer again itself rather than using those cached fields. The
' shared register functions add or remove the class in the ArcMap commands category.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports Support

Imports System.Runtime.InteropServices

Namespace EvdaTo
''' <summary>
''' Summary description for ETVerticesToGraphics.
''' </summary>
<ComClass(ETVerticesToGraphics.ClassId, ETVerticesToGraphics.InterfaceId, ETVerticesToGraphics.EventsId),
ProgId("RenveTia10.ETVerticesToGraphics")>
Public NotInheritable Class ETVerticesToGraphics
    Inherits BaseTool

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "9edd9267-3aa8-467d-8956-83afda23a26b"
    Public Const InterfaceId As String = "2e3964fb-a494-48ea-a84c-614d2c223616"
    Public Const EventsId As String = "45fefb66-6b85-4219-887b-808e233997d1"
#End Region

#Region "Class Instance Declarations"
    ''' <summary>
    ''' Holds the last answer computed by Enabled; OnCreate copies it into m_enabled, so it reflects
    ''' whatever Enabled last found.
    ''' </summary>
    Private m_bEnabled As Boolean
    ''' <summary>
    ''' Compared in AfterDraw: on a match, one Refresh is issued and the state is switched, so the
    ''' redraw that Refresh causes does not trigger yet another refresh.
    ''' </summary>
    Private m_refreshState As String
    Private m_pActiveView As IActiveView
    ''' <summary>
    ''' Declared WithEvents as Map so that assigning the focus map in OnClick connects the AfterDraw
    ''' handler below.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map
    Private m_Transform As IDisplayTransformation
    Private m_pScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' Last pointer position, written by OnMouseMove.
    ''' </summary>
    Private MoveX As Integer
    Private MoveY As Integer
    Private m_bFirstMove As Boolean

#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)

        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' The registry key is resource string 1 formatted with the class GUID, so each class registers
    ''' under its own identity.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub


#End Region
#End Region

#Region "overridden class methods"

    ''' <summary>
    ''' The captions, message, tooltip and name all come from the resource string table, and the
    ''' bitmap comes from the image resources.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Dim ms As System.IO.MemoryStream

        m_category = ResourceStrings.GetString(71)
        m_caption = ResourceStrings.GetString(10925)
        m_message = ResourceStrings.GetString(10966)
        m_toolTip = ResourceStrings.GetString(10966)
        m_name = ResourceStrings.GetString(11176)
        m_helpID = 1056
        m_helpFile = MapSession.HelpFilePath
        m_bitmap = ImageResources.vert_g

        ' The cursor is built from embedded image bytes. Any failure is swallowed so that
        ' construction still succeeds, and m_cursor is then left unset.
        Try
            ms = New System.IO.MemoryStream(ImageResources.Select_Rect_ET)
            m_cursor = New System.Windows.Forms.Cursor(ms)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Only an IMxApplication hook is stored into MapSession. A hook of another type disables the
    ''' tool, and a Nothing hook leaves m_enabled unchanged.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = hook
                    m_enabled = m_bEnabled
                Else
                    m_enabled = False
                End If
            End If
        Catch ex As Exception
            Dim tempmsg As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(71))
        End Try
    End Sub

    ''' <summary>
    ''' Recomputed on every query. A name that trims to empty (for example "  ") or names no layer
    ''' gives False. Otherwise CheckLayer, called with resource string 4537, decides. The result is
    ''' also cached in m_bEnabled.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Dim pLayer As IFeatureLayer

            If Len(Trim(MapSession.Session.DestLayerInput.Text)) > 0 Then
                pLayer = GeoHelper.FindFeatureLayer(Trim(MapSession.Session.DestLayerInput.Text))
                If pLayer Is Nothing Then
                    m_bEnabled = False
                Else
                    m_bEnabled = GeoHelper.CheckLayer(ResourceStrings.GetString(4537), pLayer)
                End If
            Else
                m_bEnabled = False
            End If

            Enabled = m_bEnabled
        End Get
    End Property

    Private Sub m_pActiveViewEvents_AfterDraw(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            If m_refreshState = ResourceStrings.GetString(94) Then
                m_pActiveView.Refresh()
                m_refreshState = ResourceStrings.GetString(101)
            End If

        Catch ex As Exception
            ' Seven slots (0 to 6) alternate resource labels with the error number, description
            ' and source, and are then joined into one message.
            Dim ts(6) As String
            ts(0) = ResourceStrings.GetString(339)
            ts(1) = CStr(Err.Number)
            ts(2) = ResourceStrings.GetString(352)
            ts(3) = Err.Description
            ts(4) = ResourceStrings.GetString(357)
            ts(5) = Err.Source
            ts(6) = ResourceStrings.GetString(4698)


            Dim tempmsg As MsgBoxResult = MsgBox(String.Concat(ts), MsgBoxStyle.OkOnly)
        End Try

    End Sub

    ''' <summary>
    ''' Stores the view objects in fields and, through the WithEvents assignment, starts receiving
    ''' AfterDraw for the current focus map.
    ''' </summary>
    Public Overrides Sub OnClick()

        Dim m_Application As IApplication
        Dim m_Document As IMxDocument

        m_Application = MapSession.MxApplication

        m_Document = m_Application.Document
        m_pActiveView = m_Document.FocusMap

        m_Transform = m_pActiveView.ScreenDisplay.DisplayTransformation

        m_pActiveViewEvents = m_Document.FocusMap

        m_pScreenDisplay = m_pActiveView.ScreenDisplay

    End Sub

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Try
            ' F2 opens the help topic named by resource string 6015. Errors from the help call are
            ' ignored.
            If keyCode = Keys.F2 Then 'the help doc shoud be displayed by pressing F2
                MapSession.ET_ShowHelp(0, ResourceStrings.GetString(6015))
            End If
        Catch ex As Exception
        End Try
    End Sub


    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub


    ''' <summary>
    ''' Runs the whole selection in a single press: TrackNew blocks while the user drags, so the
    ''' rectangle is complete before the query runs.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim pActiveView As IActiveView
        Dim pEnvelope As IEnvelope
        Dim pFeatureClass As IFeatureClass
        Dim pFtrCursor As IFeatureCursor = Nothing
        Dim pFtrLayer As IFeatureLayer
        Dim pGeoDataSet As IGeoDataset
        Dim pSpatialRef As ISpatialReference
        Dim pMap As IMap = Nothing
        Dim pMxDocument As IMxDocument = Nothing
        Dim pMouseCursor As IMouseCursor
        Dim pRubberBand As IRubberBand
        Dim pArea As IArea
        Dim iFeatureCount As Integer
        Dim pMyEnvelope As IInvalidArea


        Try

            ' The runner is created lazily once and kept in MapSession, so later clicks reuse it.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If

            pRubberBand = New RubberEnvelope
            m_bFirstMove = True

            Dim pApplication As IApplication = MapSession.MxApplication
            pMxDocument = CType(pApplication.Document, IMxDocument)
            pMap = pMxDocument.FocusMap
            pActiveView = pMap
            Dim sDesLayer, vertices_string As String
            sDesLayer = Trim(MapSession.Session.DestLayerInput.Text)
            ' The vertices text is passed on untrimmed, unlike the layer name.
            vertices_string = MapSession.Session.VerticesInput.Text

            pFtrLayer = GeoHelper.FindFeatureLayer(sDesLayer)
            If pFtrLayer Is Nothing Then Exit Sub
            pFeatureClass = pFtrLayer.FeatureClass
            If pFeatureClass Is Nothing Then Exit Sub
            pGeoDataSet = CType(pFeatureClass, IGeoDataset)
            pSpatialRef = pGeoDataSet.SpatialReference

            ' Nothing here means no rectangle was produced, and the tool stops quietly.
            pEnvelope = CType(pRubberBand.TrackNew(pActiveView.ScreenDisplay, Nothing), IEnvelope)
            If pEnvelope Is Nothing Then Exit Sub
            ' The envelope is drawn in map coordinates. It is tagged with the map's reference and
            ' then projected into the layer's reference so the query compares like with like.
            pEnvelope.SpatialReference = pMap.SpatialReference
            pEnvelope.Project(pSpatialRef)
            iFeatureCount = GeoHelper.CountFeaturesInEnvelope(pEnvelope, pFeatureClass, pSpatialRef, ResourceStrings.GetString(266))
            ' With no features inside the rectangle, the runner is never called. A positive count
            ' is handed to the runner along with the cursor.
            If iFeatureCount <= 0 Then Exit Sub

            pArea = pEnvelope

            ' Uses the same envelope and spatial relation string (266) as the count, plus resource
            ' string 474.
            pFtrCursor = GeoHelper.GetFeatureCursor(pEnvelope, pFeatureClass, pSpatialRef, ResourceStrings.GetString(266), ResourceStrings.GetString(474))

            pMouseCursor = New MouseCursor
            ' Switches the pointer to cursor 2 before the runner call.
            pMouseCursor.SetCursor(2)

            Dim bCheck As Boolean
            ' The runner receives the feature cursor, the raw vertices text, the count and the
            ' application cast to AppRef.
            bCheck = MapSession.GenFunRunner.ET_VertexGraphics(pFtrCursor, vertices_string, iFeatureCount, CType(MapSession.MxApplication, AppRef))

        Catch ex As Exception
            ' Every failure in the sequence ends here as one message box with the error number,
            ' description and source.
            Dim tempmsg As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & ResourceStrings.GetString(352) & Err.Description + ResourceStrings.GetString(357) + Err.Source + ResourceStrings.GetString(1275), MsgBoxStyle.OkOnly)
        Finally
            ' Runs on every exit, including the early Exit Sub returns. pMxDocument, pMap and
            ' pFtrCursor start as Nothing, so these calls always receive a defined value.
            MapHelpers.ETReleaseObject(pMxDocument)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pFtrCursor)
            pActiveView = Nothing
            pEnvelope = Nothing
            pRubberBand = Nothing
            pFtrLayer = Nothing
            pFeatureClass = Nothing
            pSpatialRef = Nothing
            pMyEnvelope = Nothing
            pMouseCursor = Nothing
            pGeoDataSet = Nothing
        End Try

    End Sub


    ''' <summary>
    ''' Only records the pointer position. Nothing is drawn while the pointer moves.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try

            MoveX = X
            MoveY = Y


        Catch ex As Exception
            Dim tempmsg As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & ResourceStrings.GetString(352) & Err.Description + ResourceStrings.GetString(357) + Err.Source + ResourceStrings.GetString(4808), MsgBoxStyle.OkOnly)
        End Try

    End Sub


    ''' <summary>
    ''' Left empty because TrackNew in OnMouseDown already consumes the drag, including the button
    ''' release.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

#End Region
End Class
End Namespace
