' Provides an ArcMap map tool that lets the user drag a rectangle over the map. It finds the
' features of the layer named in the session's layer combo box that fall inside the rectangle, and
' hands them to the GenFunRuntime runner's ET_CentroidGraphics routine along with the name from
' the target combo box. OnCreate stores the application hook in MapSession, and Enabled gates the
' tool on that layer existing and passing a license check. OnClick caches the focus map's view and
' display, and OnMouseDown does the selection work. The steps share state only through MapSession
' and the cached fields.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports GenFunRuntime
Imports Support

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display

Namespace EvdaTo

''' <summary>
''' ComClass exposes the class to COM under the three GUID constants below, and ProgId gives it the
''' registry name clients use to create it.
''' </summary>
<ComClass(ETCentroidGraphics.ClassId, ETCentroidGraphics.InterfaceId, ETCentroidGraphics.EventsId)> _
<System.Runtime.InteropServices.ProgId("RenveTia10.ETCentroidGraphics")> _
Public NotInheritable Class ETCentroidGraphics
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "b6f67dba-bf5b-4dc3-9139-e6d1ec025e9d"
    Public Const InterfaceId As String = "619a7b4c-2004-4ad6-8570-4320c3b0362b"
    Public Const EventsId As String = "bc57675b-a577-4b9f-b1de-95f55c6b9b04"
#End Region
#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and adds the class's GUID to the ArcMap
    ''' commands component category, so the tool can be placed on a toolbar.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    <System.Runtime.InteropServices.ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <System.Runtime.InteropServices.ComVisible(False)> _
    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub
#End Region
#Region "Component Category Registration"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim strRK As String

        ' The resource string is a format pattern, and the GUID is substituted at its {0}
        ' placeholder to build the category key.
        strRK = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(strRK)
    End Sub

    ''' <summary>
    ''' Must build exactly the same key as registration, or the category entry is left behind.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim strRK As String

        strRK = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(strRK)
    End Sub
#End Region

    ''' <summary>
    ''' Compared against two resource-string markers in the AfterDraw handler to decide whether one
    ''' extra refresh is due.
    ''' </summary>
    Private m_refreshState As String
    Private m_bEnabled As Boolean
    Private activeView As IActiveView
    ''' <summary>
    ''' WithEvents lets the AfterDraw handler follow whatever map is assigned here, and assigning a
    ''' new map detaches the old one's events.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map
    Private m_pDisplayTransformation As IDisplayTransformation
    Private screenDisplay As IScreenDisplay
    ''' <summary>
    ''' Screen pixel position of the last mouse move, despite the sng prefix being Integer.
    ''' </summary>
    Private sngLastX As Integer
    Private sngLastY As Integer
    Private m_IsRunning As Boolean

    ''' <summary>
    ''' A private list of weak references to the object instances.
    ''' </summary>
    Private Shared s_instances As New List(Of WeakReference)

    Public Sub New()
        MyBase.New()

        ' Maintain a list of weak references to the instances of this type to
        ' prevent the GC from collecting the RCWs of all instances.
        SyncLock (s_instances)
            s_instances.Add(New WeakReference(Me))
        End SyncLock

        ' Captions, tooltips and the name come from resource strings by index, so the UI text can
        ' be localized without code changes.
        MyBase.m_category = ResourceStrings.GetString(71)
        MyBase.m_caption = ResourceStrings.GetString(7119)
        MyBase.m_message = ResourceStrings.GetString(7178)
        MyBase.m_toolTip = ResourceStrings.GetString(7178)
        MyBase.m_name = ResourceStrings.GetString(7390)
        MyBase.m_helpID = 1056
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.centroids

        ' If the embedded cursor image cannot be read, the exception is swallowed and m_cursor
        ' stays unset, leaving the base tool's default cursor.
        Try
            Dim memoryStream As New System.IO.MemoryStream(ImageResources.Select_Rect_ET)
            m_cursor = New System.Windows.Forms.Cursor(memoryStream)
        Catch ex As Exception
        End Try

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        'this is the 'object' sent from ESRI Application and represents
        'the current instance of the appliation - MxApplication
        'This is cast to IMxApplication - the Hook is now this instance of MxApplication
        Try
            ' A null hook leaves m_enabled untouched, while a hook of any other type disables the
            ' tool.
            If Not (hook Is Nothing) Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = CType(hook, IMxApplication)
                    ' Until Enabled has been evaluated, m_bEnabled still holds its default of False.
                    m_enabled = m_bEnabled
                Else
                    m_enabled = False 'Toolbar disabled
                End If
            End If
        Catch ex As Exception
            Dim result As MsgBoxResult = MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try

    End Sub

    ''' <summary>
    ''' Trims the layer combo text and looks the layer up by name, then asks GeoHelper for a license
    ''' check on that layer. For example, "  Parcels " becomes "Parcels", and if no such layer
    ''' exists the property exits before assigning Enabled, so it returns the Boolean default False.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            'This command is disabled if no layer is selected
            Dim pFL As IFeatureLayer
            Dim sLayer As String
            ' Blank or whitespace-only combo text disables the tool without any layer lookup.
            If Len(Trim(MapSession.Session.cboLayer.Text)) > 0 Then
                sLayer = Trim(MapSession.Session.cboLayer.Text)
                pFL = GeoHelper.ETGetLayerByName(sLayer)
                If pFL Is Nothing Then
                    m_bEnabled = False
                    Exit Property
                Else
                    ' m_bEnabled is kept as a field so OnCreate can reuse the last result.
                    m_bEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(2053), pFL)
                End If
            Else
                m_bEnabled = False
            End If
            Enabled = m_bEnabled
        End Get
    End Property

    ''' <summary>
    ''' After each draw of the cached map, if the state equals the first marker, it refreshes the
    ''' view once and switches to the second marker, so the refresh's own redraw does not trigger
    ''' another.
    ''' </summary>
    Private Sub ActiveViewEventsAfterDrawDelegate(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            If m_refreshState = ResourceStrings.GetString(94) Then
                activeView.Refresh()
                m_refreshState = ResourceStrings.GetString(101)
            End If

        Catch ex As Exception
            Dim result As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698))
            Exit Sub
        End Try

    End Sub


    ''' <summary>
    ''' Caches the focus map as it is at click time. If the user later switches the focus map, the
    ''' cached view and event source still point at the old one until the tool is clicked again.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pApp As IApplication
        Dim pMxDoc As IMxDocument

        pApp = MapSession.MxApplication
        pMxDoc = pApp.Document
        activeView = pMxDoc.FocusMap
        m_pDisplayTransformation = activeView.ScreenDisplay.DisplayTransformation
        ' Assigning this WithEvents field is what hooks the AfterDraw handler to the map.
        m_pActiveViewEvents = pMxDoc.FocusMap
        screenDisplay = activeView.ScreenDisplay
    End Sub

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Try
            ' F2 opens context help, and any failure doing so is ignored.
            If keyCode = System.Windows.Forms.Keys.F2 Then
                Call MapSession.ET_ShowHelp(0, ResourceStrings.GetString(6015))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Key presses are handled on key up instead.
    ''' </summary>
    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pMxDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim eCur As IFeatureCursor = Nothing
        Dim rb As IRubberBand
        Dim pAV As IActiveView
        Dim pFL As IFeatureLayer
        Dim pFeatCls As IFeatureClass
        Dim pGeoDS As IGeoDataset
        Dim pSpacRef As ISpatialReference
        Dim pEnv As IEnvelope
        Dim pInvArea As ESRI.ArcGIS.Geodatabase.IInvalidArea
        Dim pCursor As IMouseCursor
        Try
            ' The runner is created lazily and kept in MapSession, so later clicks reuse the same
            ' instance.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New TGTEGenFunRun
            End If
            rb = New RubberEnvelope

            m_IsRunning = True

            Dim pApp As IApplication
            pApp = MapSession.MxApplication

            pMxDoc = pApp.Document
            pMap = pMxDoc.FocusMap
            pAV = pMap

            ' cboLayer supplies the layer to search, and cboTarget's text is only passed on to the
            ' runner as the target name.
            Dim pLayer As String = MapSession.Session.cboLayer.Text
            Dim sLayer As String = MapSession.Session.cboTarget.Text
            pFL = GeoHelper.ETGetLayerByName(pLayer)
            If pFL Is Nothing Then Exit Sub
            pFeatCls = pFL.FeatureClass
            If pFeatCls Is Nothing Then
                Exit Sub
            End If
            pGeoDS = pFeatCls
            pSpacRef = pGeoDS.SpatialReference
            ' TrackNew lets the user drag the rubber-band rectangle and returns it in map
            ' coordinates. A Nothing result ends the click without work.
            pEnv = rb.TrackNew(pAV.ScreenDisplay, Nothing)
            If pEnv Is Nothing Then
                Exit Sub
            End If
            ' The envelope is tagged with the map's spatial reference and then projected into the
            ' layer's. For example, a box drawn on a map in geographic degrees is converted to the
            ' layer's projected units before querying.
            pEnv.SpatialReference = pMap.SpatialReference
            pEnv.Project(pSpacRef)
            ' Counts first, so an empty selection ends before any cursor is opened. The count and
            ' the cursor use the same envelope, class, reference and resource string.
            Dim iCnt As Integer = GeoHelper.CountFeatures(pEnv, pFeatCls, pSpacRef, ResourceStrings.GetString(266))

            If iCnt <= 0 Then Exit Sub

            Dim pArea As IArea = pEnv

            eCur = GeoHelper.GetFeatureCursor(pEnv, pFeatCls, pSpacRef, ResourceStrings.GetString(266), ResourceStrings.GetString(474))
            ' Changes the mouse cursor before the runner call.
            pCursor = New MouseCursor
            pCursor.SetCursor(2)

            ' Passes the open cursor, target name, precomputed count and application to the
            ' runner. The Boolean result is not examined here.
            Dim bResult As Boolean = MapSession.GenFunRunner.ET_CentroidGraphics(eCur, sLayer, iCnt, CType(MapSession.MxApplication, AppRef))

        Catch ex As Exception
            Dim result As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(1275))
            Exit Sub
        Finally
            ' Finally also runs on every early Exit Sub, so the document, map and feature cursor
            ' are released on each path, while the other references are only cleared.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(eCur)
            pAV = Nothing
            pEnv = Nothing
            rb = Nothing
            pFL = Nothing
            pFeatCls = Nothing
            pSpacRef = Nothing
            pInvArea = Nothing
            pCursor = Nothing
            pGeoDS = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Only records the pointer position, because dragging is handled inside TrackNew.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            sngLastX = X
            sngLastY = Y
        Catch ex As Exception
            Dim result As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4808))
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Nothing happens on release, because the whole rectangle is captured during OnMouseDown.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub


End Class

End Namespace
