' Provides an ArcMap tool that, on a map click, finds the single line or polygon feature of the
' target layer under the pointer, asks for a distance and passes the work to the shared runner's
' ET_GraphicPointAtDistance. The target layer and the field come from the session's cboTarget and
' cboSureField controls, and Enabled checks the layer and the license again each time ArcMap
' queries it. OnClick runs when the tool is activated and caches the focus map's view, display
' transformation and screen display, then subscribes to its AfterDraw event. OnMouseMove records
' the pointer position, and OnKeyUp shows help on F2.
Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display

Namespace EvdaTo
''' <summary>
''' The three GUID constants below give the tool its COM identity, and resource string 1 builds the
''' registration key from the class GUID.
''' </summary>
<ComClass(ETGraphicPointAtDistance.ClassId, ETGraphicPointAtDistance.InterfaceId, ETGraphicPointAtDistance.EventsId), ProgId("RenveTia10.ETGraphicPointAtDistance")> _
Public NotInheritable Class ETGraphicPointAtDistance
    Inherits BaseTool
#Region "COM GUIDs"
    Public Const ClassId As String = "e3dcabaa-3956-4988-8899-8338f8f77ecf"
    Public Const InterfaceId As String = "89cbcbc1-0855-4e2d-bf6b-814e751fe867"
    Public Const EventsId As String = "f2d5c377-1ac0-4dd5-98d4-a65a84992ca9"
#End Region

    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.

    Private WithEvents m_pActiveViewEvents As Map
    ''' <summary>
    ''' The last value computed by Enabled; OnCreate copies it into m_enabled, where it is still
    ''' False at creation.
    ''' </summary>
    Private m_blEnabled As Boolean
    ''' <summary>
    ''' The AfterDraw handler compares this with resource strings: when it matches resource 94, one
    ''' refresh is made and the value is switched to resource 101.
    ''' </summary>
    Private m_updatingExtent As String
    ''' <summary>
    ''' These three are set together in OnClick, which also makes the AfterDraw subscription, so
    ''' m_pActiveView is assigned before that handler can run.
    ''' </summary>
    Private m_pActiveView As IActiveView
    Private m_pDisplay As IDisplayTransformation
    Private m_pScreenDisplay As IScreenDisplay

    ''' <summary>
    ''' The last pointer position in screen pixels, written by OnMouseMove.
    ''' </summary>
    Private iX As Integer
    Private iY As Integer
    ''' <summary>
    ''' Set to True on every mouse down.
    ''' </summary>
    Private bDrawGuide As Boolean

    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ETGraphicPointAtDistance.RegisterFunctionImpl(registerType)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ETGraphicPointAtDistance.UnregisterFunctionImpl(registerType)
    End Sub

    ''' <summary>
    ''' Builds the key from resource string 1 and the GUID; UnregisterFunctionImpl must build the
    ''' same key to remove it.
    ''' </summary>
    Private Shared Sub RegisterFunctionImpl(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        Dim s As String
        s = String.Format(Support.ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(s)
    End Sub

    Private Shared Sub UnregisterFunctionImpl(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        Dim s As String
        s = String.Format(Support.ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(s)
    End Sub

#Region "SydaTro Menu Interface Members"

    ''' <summary>
    ''' Fills the BaseTool captions, the help data and the bitmap from resources before loading the
    ''' custom cursor.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        MyBase.m_category = Support.ResourceStrings.GetString(71)
        MyBase.m_caption = Support.ResourceStrings.GetString(8801)
        MyBase.m_message = Support.ResourceStrings.GetString(8852)
        MyBase.m_toolTip = Support.ResourceStrings.GetString(8852)
        MyBase.m_name = Support.ResourceStrings.GetString(8945)
        MyBase.m_helpID = 1056
        MyBase.m_helpFile = Support.MapSession.HelpFilePath

        MyBase.m_bitmap = Support.ImageResources.point_distance_g1

        ' The cursor is read from an embedded image stream; if that fails, the error is ignored
        ' and the tool keeps the BaseTool default cursor.
        Try
            Dim s As System.IO.MemoryStream
            s = New MemoryStream(Support.ImageResources.sel_new1)
            MyBase.m_cursor = New System.Windows.Forms.Cursor(s)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the editor command, this tool subscribes to no editor events, so its availability
    ''' comes only from Enabled.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    Support.MapSession.MxApplication = CType(hook, IMxApplication)

                    MyBase.m_enabled = m_blEnabled
                Else : MyBase.m_enabled = False
                End If
            End If
        Catch ex As Exception
            Dim vbrslts As MsgBoxResult
            vbrslts = MsgBox(Err.Description, MsgBoxStyle.OkOnly, Support.ResourceStrings.GetString(71))
        End Try
    End Sub

    ''' <summary>
    ''' Computed on every query. A blank cboTarget, or a name that matches no feature layer,
    ''' disables the tool; otherwise the license check keyed by resource 4537 is made against that
    ''' layer. For example, a target text of only spaces trims to length 0 and returns False.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Dim curLayer As IFeatureLayer
            Dim layerName As String

            If Len(Trim(Support.MapSession.Session.cboTarget.Text)) > 0 Then
                layerName = Trim(Support.MapSession.Session.cboTarget.Text)
                curLayer = Support.GeoHelper.ETGetLayerByName(layerName)

                If curLayer Is Nothing Then
                    m_blEnabled = False
                    Return m_blEnabled
                Else
                    m_blEnabled = Support.GeoHelper.CheckLicense(Support.ResourceStrings.GetString(4537), curLayer)
                End If

            Else : m_blEnabled = False
            End If
            Return m_blEnabled
        End Get
    End Property

    ''' <summary>
    ''' A refresh causes another draw, so the state is moved off resource 94 to keep the refresh
    ''' from repeating after every AfterDraw.
    ''' </summary>
    Private Sub pScreenDisplay_AfterDraw(ByVal Display As IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        ' AfterDraw event members
        Try
            Select Case m_updatingExtent
                Case Support.ResourceStrings.GetString(94)
                    m_pActiveView.Refresh()

                    m_updatingExtent = Support.ResourceStrings.GetString(101)
            End Select
        Catch ex As Exception
            Dim strError As String
            strError = Support.ResourceStrings.GetString(339) + CStr(Err.Number) + Support.ResourceStrings.GetString(352) + Err.Description + Support.ResourceStrings.GetString(357) + Err.Source + Support.ResourceStrings.GetString(4698)
            MsgBox(strError)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the tool is chosen; reading from the current document makes the cached view follow
    ''' the map in focus at that moment. Assigning m_pActiveViewEvents again replaces any earlier
    ''' AfterDraw subscription.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim app As IApplication = CType(Support.MapSession.MxApplication, IApplication)
        Dim pMxDoc As IMxDocument = DirectCast(app.Document, IMxDocument)
        m_pActiveView = DirectCast(pMxDoc.FocusMap, IActiveView)
        m_pDisplay = m_pActiveView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = DirectCast(pMxDoc.FocusMap, Map)
        m_pScreenDisplay = m_pActiveView.ScreenDisplay
    End Sub

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        ' Errors from the help call are ignored, so a key press never interrupts the tool.
        Try
            If keyCode = Keys.F2 Then
                Support.MapSession.ET_ShowHelp(0, Support.ResourceStrings.GetString(6015))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Key-down is not handled; help is shown on key release in OnKeyUp.
    ''' </summary>
    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    ''' <summary>
    ''' Searches a small box around the click in the layer's coordinates, requires exactly one
    ''' matching feature, asks for the distance and calls the runner.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim theResult As Boolean
        Dim pMxDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pfc As IFeatureClass = Nothing
        Dim cursor As IFeatureCursor = Nothing
        Dim pcurFeature As IFeatureLayer
        Dim pCurGeoDS As IGeoDataset
        Dim pCurSR, pMapSR As ISpatialReference
        Dim pEnv As IEnvelope = Nothing
        Dim pRbEnv As ESRI.ArcGIS.Display.IRubberBand
        Dim pActiveView As IActiveView
        Dim HasCurve, srid As Integer
        Dim lpDistance, toDistance As Double
        Dim strLayerName, strLayerFieldName As String
        Dim pMxApp As IApplication
        Dim pFeature As IFeature
        Dim pShape As IGeometry
        Dim pStartLine As IPolyline
        Dim pStartPoint As IPoint
        Dim pIsectTarget As ITopologicalOperator
        Dim editCursor As IMouseCursor

        Try
            If Support.MapSession.GenFunRunner Is Nothing Then Support.MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            bDrawGuide = True  'control for drawing

            pMxApp = CType(Support.MapSession.MxApplication, IApplication)
            pMxDoc = CType(pMxApp.Document, IMxDocument)
            pMap = pMxDoc.FocusMap
            pMapSR = pMap.SpatialReference

            pActiveView = CType(pMap, IActiveView)
            ' Converts the clicked pixel position into map units.
            pStartPoint = pActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            pEnv = pStartPoint.Envelope
            ' Grows the point's envelope by the document search tolerance; with asRatio False the
            ' amount is in map units instead of a factor.
            pEnv.Expand(pMxDoc.SearchTolerance, pMxDoc.SearchTolerance, False)
            strLayerName = Support.MapSession.Session.cboTarget.Text
            strLayerFieldName = Support.MapSession.Session.cboSureField.Text

            pcurFeature = Support.GeoHelper.ETGetLayerByName(strLayerName)
            If pcurFeature Is Nothing Then
                Exit Sub
            End If
            pfc = pcurFeature.FeatureClass
            pCurGeoDS = CType(pfc, IGeoDataset)
            pCurSR = pCurGeoDS.SpatialReference
            ' The envelope is given the map reference before it is projected to the layer
            ' reference, so the search runs in the feature class's own coordinates.
            pEnv.SpatialReference = pMapSR
            pEnv.Project(pCurSR)
            ' Counts the features in the box; any count other than exactly one, such as none or
            ' two overlapping features, beeps and ends the click.
            HasCurve = Support.GeoHelper.CountFeatures(pEnv, pfc, pCurSR, Support.ResourceStrings.GetString(266))
            If HasCurve <> 1 Then
                Beep()
                Exit Sub
            End If
            cursor = Support.GeoHelper.GetFeatureCursor(pEnv, pfc, pCurSR, Support.ResourceStrings.GetString(266), Support.ResourceStrings.GetString(474))

            pFeature = cursor.NextFeature
            ' ShapeCopy returns a geometry that can be changed without touching the stored
            ' feature.
            pShape = pFeature.ShapeCopy
            ' Lines are used as they are, polygons are reduced to their boundary so the length
            ' becomes the perimeter, and other geometry types end the click silently.
            If pShape.GeometryType = esriGeometryType.esriGeometryPolyline Then
                pStartLine = DirectCast(pShape, IPolyline)
            ElseIf pShape.GeometryType = esriGeometryType.esriGeometryPolygon Then
                pIsectTarget = DirectCast(pShape, ITopologicalOperator)
                pStartLine = CType(pIsectTarget.Boundary, IPolyline)
            Else
                Exit Sub
            End If

            ' srid is used here as the number of decimals for showing lengths: 8 in a geographic
            ' system, 3 otherwise. For example, a 123.45678 line shows as 123.457, with a default
            ' of 61.728.
            If TypeOf pMapSR Is IGeographicCoordinateSystem Then
                srid = 8
            Else
                srid = 3
            End If

            lpDistance = pStartLine.Length
            Dim vResult As Support.ValueInputForm
            vResult = New Support.ValueInputForm
            ' Shows the full length and offers half of it as the default; the form returns the
            ' distance the user enters.
            toDistance = vResult.getModalResult(Support.ResourceStrings.GetString(8659), Support.ResourceStrings.GetString(8694), FormatNumber(lpDistance, srid), Support.ResourceStrings.GetString(8719), FormatNumber(lpDistance / 2, srid), Support.ResourceStrings.GetString(6825), False, pEnv)

            ' A zero or negative distance shows a message and ends the click.
            If toDistance <= 0 Then
                Dim vbRslts As MsgBoxResult
                vbRslts = MsgBox(Support.ResourceStrings.GetString(8750))
                Exit Sub
            End If

            ' A second cursor over the same box is opened with resource 287 as the last argument,
            ' and this is the one the runner receives.
            cursor = Support.GeoHelper.GetFeatureCursor(pEnv, pfc, pCurSR, Support.ResourceStrings.GetString(266), Support.ResourceStrings.GetString(287))

            ' The click point is given the map reference and then projected into the layer
            ' reference, the same way as the envelope.
            pStartPoint.SpatialReference = pMapSR
            pStartPoint.Project(pCurSR)

            editCursor = New MouseCursor()
            editCursor.SetCursor(2)      '  2 is the HourGlass

            ' Passes the cursor, the field named in cboSureField, the distance and the search
            ' envelope to the runner; its Boolean result is kept in theResult.
            theResult = Support.MapSession.GenFunRunner.ET_GraphicPointAtDistance(cursor, strLayerFieldName, toDistance, pEnv, CType(Support.MapSession.MxApplication, AppRef))

        Catch ex As Exception
            Dim strError As String
            strError = Support.ResourceStrings.GetString(339) + CStr(Err.Number) + Support.ResourceStrings.GetString(352) + Err.Description + Support.ResourceStrings.GetString(357) + Err.Source + Support.ResourceStrings.GetString(4765)
            MsgBox(strError)
        Finally
            ' COM references to the document, the map and the current cursor are released
            ' explicitly; the other locals are only set to Nothing.
            Support.MapHelpers.ETReleaseObject(pMxDoc)
            Support.MapHelpers.ETReleaseObject(pMap)
            Support.MapHelpers.ETReleaseObject(cursor)

            pActiveView = Nothing
            pEnv = Nothing
            pRbEnv = Nothing
            pcurFeature = Nothing
            pfc = Nothing
            pCurSR = Nothing
            editCursor = Nothing
            pCurGeoDS = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Stores only the pointer position; nothing is drawn here.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            iX = X
            iY = Y
        Catch ex As Exception
            Dim strError As String
            strError = Support.ResourceStrings.GetString(339) + CStr(Err.Number) + Support.ResourceStrings.GetString(352) + Err.Description + Support.ResourceStrings.GetString(357) + Err.Source + Support.ResourceStrings.GetString(4808)
            MsgBox(strError)
        End Try
    End Sub

    ''' <summary>
    ''' Mouse release is not handled; all work happens in OnMouseDown.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

#End Region
End Class
End Namespace
