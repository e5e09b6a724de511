' An ArcMap tool that turns the features the user encloses with a dragged rectangle into graphics
' by handing them to the GenFun runtime. Registration puts the class into the MxCommands category
' so ArcMap can list it. Enabled decides availability from the layer named in the session's input
' box. OnClick caches the focus map's view and hooks its AfterDraw event. OnMouseDown then does
' the work: it tracks the rectangle, queries the input layer inside it, and passes the feature
' cursor, feature count and target layer name to the runner.
Option Strict Off
Option Explicit On

Imports System
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Drawing

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports Support
Imports GenFunRuntime

Namespace EvdaTo
''' <summary>
''' The three constant GUIDs below fix the COM identity, so changing them makes ArcMap treat the
''' tool as a different command.
''' </summary>
<ComClass(ETFeaturesToGraphics.ClassId, ETFeaturesToGraphics.InterfaceId, ETFeaturesToGraphics.EventsId)> _
<ProgId("RenveTia10.ETFeaturesToGraphics")> _
 Public NotInheritable Class ETFeaturesToGraphics
    Inherits BaseTool

#Region "Class Constructor"
    ''' <summary>
    ''' Called by COM registration; the real work is in RegistrationCore.
    ''' </summary>
    <ComRegisterFunction()> _
       <ComVisible(False)> _
   Public Shared Sub RegisterFunction(ByVal registerType As Type)


        RegistrationCore(registerType)
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
       Public Shared Sub UnregisterFunction(ByVal registerType As Type)

        UnregisterCore(registerType)
    End Sub


    ''' <summary>
    ''' Builds the component-category key from resource string 1 with the type's GUID filled in,
    ''' then registers it under MxCommands. UnregisterCore builds the same key, so both must use the
    ''' same format.
    ''' </summary>
    Private Shared Sub RegistrationCore(ByVal o As Type)
        Dim regKey As String
        regKey = String.Format(ResourceStrings.GetString(1), o.GUID)

        MxCommands.Register(regKey)

    End Sub

    Private Shared Sub UnregisterCore(ByVal o As Type)
        Dim regKey As String
        regKey = String.Format(ResourceStrings.GetString(1), o.GUID)
        MxCommands.Unregister(regKey)

    End Sub

    Public Const ClassId As String = "150cc523-a020-4c93-aee2-3f7ed584a983"
    Public Const InterfaceId As String = "2e7443ee-c9a4-458c-8deb-b42109be7f97"
    Public Const EventsId As String = "e2983f81-59e5-450b-8e2b-3e6f92618402"


    ''' <summary>
    ''' Caption, message, tooltip and name all come from the resource table, so changing text means
    ''' editing resources, not this code.
    ''' </summary>
    Sub New()
        MyBase.New()

        m_category = ResourceStrings.GetString(71)
        m_caption = ResourceStrings.GetString(8427)
        m_message = ResourceStrings.GetString(8468)
        m_toolTip = ResourceStrings.GetString(8468)
        m_name = ResourceStrings.GetString(8618)
        m_helpID = 1056
        m_helpFile = MapSession.HelpFilePath

        m_bitmap = ImageResources.f_g2

        ' Loading the embedded cursor may fail; the error is swallowed and m_cursor stays unset
        ' rather than stopping the tool from being created.
        Try
            Dim cursorStream As System.IO.MemoryStream = New System.IO.MemoryStream(ImageResources.Select_Rect_ET)
            m_cursor = New System.Windows.Forms.Cursor(cursorStream)
        Catch ex As Exception
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Declared as Map WithEvents so AfterDraw can be handled; OnClick assigns it, which is what
    ''' starts the event subscription.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map

    ''' <summary>
    ''' Cached result of the last Enabled check; OnCreate copies it into m_enabled.
    ''' </summary>
    Private m_layerEnabled As Boolean
    Private m_drawMode As String
    Private m_activeView As IActiveView
#Region "Overridden Class Methods"
    Private m_displayTransform As IDisplayTransformation
    Private m_screenDisplay As IScreenDisplay
    Private m_mouseX, m_mouseY As Integer
    Private m_isTracking As Boolean

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    ' Get the hook
                    MapSession.MxApplication = CType(hook, IMxApplication)
                    ' Only an ArcMap application hook enables the tool; any other hook type
                    ' disables it.
                    m_enabled = m_layerEnabled
                Else
                    m_enabled = False
                End If
            End If

        Catch ex As Exception
            'Error Handling
            Dim d As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(71))
        End Try
    End Sub

    ''' <summary>
    ''' Enabled only when the input box names a feature layer that GeoHelper can find and that
    ''' passes the license check for that layer. An empty or blank box, or an unknown layer name,
    ''' gives False.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            If Len(Trim(MapSession.Session.InputLayerBox.Text)) > 0 Then
                Dim lyr As IFeatureLayer
                Dim FeatureClassName As String
                FeatureClassName = Trim(MapSession.Session.InputLayerBox.Text)
                lyr = GeoHelper.FindFeatureLayer(FeatureClassName)
                If lyr Is Nothing Then
                    m_layerEnabled = False
                    ' Exit Property returns the default False, matching m_layerEnabled.
                    Exit Property
                Else
                    m_layerEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(64), lyr)
                End If
            Else
                m_layerEnabled = False
            End If
            Return m_layerEnabled
        End Get
    End Property

    ''' <summary>
    ''' Runs after every map draw once OnClick has hooked the map. It depends on m_activeView set by
    ''' OnClick; without it the error lands in the catch block.
    ''' </summary>
    Private Sub RefreshAfterDraw(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            ' Refreshes only when the draw mode matches resource 94, then switches the mode so the
            ' draw that Refresh causes does not refresh again.
            If m_drawMode = ResourceStrings.GetString(94) Then
                m_activeView.Refresh()
                m_drawMode = ResourceStrings.GetString(101)
            End If
        Catch ex As Exception
            ' The message is error number, description and source joined with resource labels; the
            ' last resource string differs in each handler and tells them apart.
            Dim s() As String = New String() {ResourceStrings.GetString(339), CStr(Err.Number), ResourceStrings.GetString(352), Err.Description, ResourceStrings.GetString(357), Err.Source, ResourceStrings.GetString(4698)}
            Dim d As MsgBoxResult = MsgBox(String.Concat(s), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, Nothing)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Must run before drawing events matter: it caches the focus map's view, transform and screen
    ''' display and subscribes to the map's events.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim app As IApplication

        Dim mxDoc As IMxDocument = Nothing
        app = MapSession.MxApplication

        mxDoc = app.Document
        m_activeView = mxDoc.FocusMap
        m_displayTransform = m_activeView.ScreenDisplay.DisplayTransformation

        m_pActiveViewEvents = mxDoc.FocusMap
        m_screenDisplay = m_activeView.ScreenDisplay
    End Sub

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim tmpstr As String
        Try
            ' Only F2 does anything here: it opens help topic resource 6015. Help failures are
            ' ignored.
            If (keyCode = System.Windows.Forms.Keys.F2) Then
                tmpstr = ResourceStrings.GetString(6015)
                MapSession.ET_ShowHelp(0, tmpstr)
            End If
        Catch ex As Exception

        End Try

    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim bResult As Boolean
        Dim fl_num As Integer
        Dim pActiveView As IActiveView
        Dim pEnv As IEnvelope
        Dim lgfcfeaadm As IFeatureClass
        Dim pFeatCursor As IFeatureCursor
        Dim lgfe As IFeatureLayer
        Dim pgfc As IGeoDataset
        Dim m_pSpatialRef As ISpatialReference
        Dim pMap As IMap
        ' This local hides the cursor field set in the constructor; it is the application-wide
        ' busy cursor used during the run.
        Dim m_cursor As IMouseCursor
        Dim pMxDoc As IMxDocument = Nothing
        pMap = Nothing
        pFeatCursor = Nothing
        Dim pINvalidArea As ESRI.ArcGIS.Geodatabase.IInvalidArea
        Dim rbEnvelope As ESRI.ArcGIS.Display.IRubberBand
        Dim app As IApplication
        Dim pArea As IArea
        Dim FLN1, FLN2 As String
        Dim pAppRef As AppRef
        Try
            ' The runner is created lazily and kept on MapSession, so later clicks reuse it.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New TGTEGenFunRunClass
            End If

            rbEnvelope = New ESRI.ArcGIS.Display.RubberEnvelopeClass
            m_isTracking = True

            app = MapSession.MxApplication
            pMxDoc = app.Document
            pMap = pMxDoc.FocusMap
            pActiveView = pMap

            FLN1 = Trim(MapSession.Session.InputLayerBox.Text)
            FLN2 = MapSession.Session.TargetLayerBox.Text

            lgfe = GeoHelper.FindFeatureLayer(FLN1)
            If lgfe Is Nothing Then Exit Sub
            lgfcfeaadm = lgfe.FeatureClass
            If lgfcfeaadm Is Nothing Then Exit Sub

            pgfc = lgfcfeaadm
            m_pSpatialRef = pgfc.SpatialReference

            ' Tracks the user's rubber-band drag on the screen display; if no envelope comes back,
            ' nothing is done.
            pEnv = CType(rbEnvelope.TrackNew(pActiveView.ScreenDisplay, Nothing), ESRI.ArcGIS.Geometry.IEnvelope)
            If pEnv Is Nothing Then Exit Sub
            ' The envelope is tagged with the map's spatial reference and then projected into the
            ' layer's, so the query below matches the layer's coordinates.
            pEnv.SpatialReference = pMap.SpatialReference
            pEnv.Project(m_pSpatialRef)

            fl_num = GeoHelper.CountFeaturesInEnvelope(pEnv, lgfcfeaadm, m_pSpatialRef, ResourceStrings.GetString(266))
            ' An empty box is a no-op: a drag over 0 features exits here without calling the
            ' runner.
            If fl_num <= 0 Then Exit Sub
            pArea = pEnv

            pFeatCursor = GeoHelper.GetFeatureCursor(pEnv, lgfcfeaadm, m_pSpatialRef, ResourceStrings.GetString(266), ResourceStrings.GetString(474))

            m_cursor = New MouseCursorClass

            m_cursor.SetCursor(2)
            pAppRef = MapSession.MxApplication
            ' The runner gets the cursor over the same features that were counted, the target
            ' layer name as typed, and the count, which should match what the cursor yields.
            bResult = MapSession.GenFunRunner.ET_FeaturesToGraphicsRun(pFeatCursor, FLN2, fl_num, pAppRef)
        Catch ex As Exception
            Dim s() As String = New String() {ResourceStrings.GetString(339), CStr(Err.Number), ResourceStrings.GetString(352), Err.Description, ResourceStrings.GetString(357), Err.Source, ResourceStrings.GetString(1275)}
            Dim d As MsgBoxResult = MsgBox(String.Concat(s), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, Nothing)
            Return

        Finally
            ' Finally also runs after the early Exit Sub paths and after the error Return, so the
            ' COM document, map and feature cursor are released on every path.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pFeatCursor)
            pActiveView = Nothing
            pEnv = Nothing
            rbEnvelope = Nothing
            lgfe = Nothing
            lgfcfeaadm = Nothing
            pgfc = Nothing
            m_pSpatialRef = Nothing
            pINvalidArea = Nothing
            m_cursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Only records the last pointer position; errors are reported with the move-specific message.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            m_mouseX = X
            m_mouseY = Y
        Catch ex As Exception

            Dim s() As String = New String() {ResourceStrings.GetString(339), CStr(Err.Number), ResourceStrings.GetString(352), Err.Description, ResourceStrings.GetString(357), Err.Source, ResourceStrings.GetString(4808)}
            Dim d As MsgBoxResult = MsgBox(String.Concat(s), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, Nothing)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Mouse up has no work, because TrackNew in OnMouseDown already handles the whole drag.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub
#End Region

End Class
End Namespace
