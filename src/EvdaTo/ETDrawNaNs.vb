' Adds an ArcMap toggle command that marks points in red on the focus map for the editor's current
' layer. OnCreate stores the application in MapSession, takes the editor and subscribes to editing
' start and new-document events, which recompute the enabled state. OnClick flips m_checked and,
' when it turns on, assigns the focus map to a WithEvents field so that its AfterDraw event
' reaches OnAfterDraw. OnAfterDraw asks MapSession.GenFunRunner for a point collection and draws
' each point. OnCreate must run before OnClick or a draw, because both read
' MapSession.MxApplication.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports Support


Namespace EvdaTo
''' <summary>
''' COM-visible so that ArcMap can create the command through the ProgId and the three GUID
''' constants below; BaseCommand supplies the command plumbing that ArcMap calls.
''' </summary>
<ComClass(ETDrawNaNs.ClassId, ETDrawNaNs.InterfaceId, ETDrawNaNs.EventsId), _
   ProgId("RenveTia10.ETDrawNaNs")> _
    Public NotInheritable Class ETDrawNaNs
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
    ' A creatable COM class must have a Guid attribute to specify its
    ' class identifier. Also, the class must be registered in the COM
    ' registry, and it must be non-abstract and have public default 
    ' constructor to be created by ArcGIS for Desktop applications.

    Public Const ClassId As String = "460bf4e8-31a3-4318-87db-e58ac77553eb"
    Public Const InterfaceId As String = "8e5a04c0-f7d9-415c-8709-403503aa8c82"
    Public Const EventsId As String = "3b32d3a9-24c4-4912-b706-ed74e1fb43f2"

    Private m_pEditor As IEditor
    Private WithEvents m_pEditorEvents As Editor
    Private WithEvents m_pActiveViewEvents As Map
    Dim m_enabled As Boolean
    Dim m_checked As Boolean

    ''' <summary>
    ''' Fills the BaseCommand fields from resource strings; caption, message and tooltip share one
    ''' string.
    ''' </summary>
    Public Sub New()
        m_category = ResourceStrings.GetString(71)
        m_caption = ResourceStrings.GetString(58074)
        m_message = ResourceStrings.GetString(58074)
        m_toolTip = ResourceStrings.GetString(58074)
        m_name = ResourceStrings.GetString(58149)
        m_helpID = 1052
        m_helpFile = MapSession.HelpFilePath
        m_bitmap = ImageResources.drawNaNs
    End Sub

#Region "Component Category Registration"
    ''' <summary>
    ''' Runs during COM registration and places the command in the MxCommands category so ArcMap can
    ''' list it.
    ''' </summary>
    <ComRegisterFunctionAttribute(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunctionAttribute(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The registry key is the GUID formatted into resource string 1; unregistration builds the
        ' same key so the two stay paired.
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an IMxApplication hook is wired up; any other hook leaves the editor unset and
            ' m_enabled at its default False.
            If Not hook Is Nothing Then
                If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                    ' Set the hook
                    MapSession.MxApplication = CType(hook, IMxApplication)

                    'Get the editor
                    m_pEditor = EditorAccess.GetEditor()
                    ' The cast to the Editor class lets the WithEvents field receive
                    ' OnStartEditing, which UpdateEnabled handles.
                    m_pEditorEvents = CType(m_pEditor, Editor)
                    ' A new document brings a new focus map, so UpdateAndRefresh re-hooks
                    ' AfterDraw on it while the toggle is on.
                    AddHandler CType(CType(hook, IApplication).Document, IDocumentEvents_Event).NewDocument, AddressOf UpdateAndRefresh

                End If
            End If
        Catch ex As Exception
            ' Any setup failure is reported in a message box and the command is left unwired.
            Dim msgResponse As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(71))
        End Try
    End Sub
    ' ESRI Пример

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' Stays False until UpdateEnabled or UpdateAndRefresh runs.
            Return m_enabled
        End Get
    End Property

    ''' <summary>
    ''' Reports the toggle state that OnClick flips and that OnAfterDraw may clear.
    ''' </summary>
    Public Overrides ReadOnly Property Checked() As Boolean
        Get
            Return m_checked
        End Get
    End Property

    Private Sub UpdateAndRefresh()
        Dim mxdoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = Nothing
        Dim activeView As ESRI.ArcGIS.Carto.IActiveView = Nothing
        Try
            ' On a new document the enabled state is recomputed, and a failure below forces it to
            ' False.
            m_enabled = GeoHelper.IsAvailable(ResourceStrings.GetString(4537), False, True)
            If m_checked = True Then
                Dim hookHelper As ESRI.ArcGIS.Framework.IApplication
                hookHelper = MapSession.MxApplication
                mxdoc = hookHelper.Document
                activeView = mxdoc.FocusMap
                ' Reassigning the WithEvents field moves the AfterDraw subscription from the old
                ' map to the new focus map.
                m_pActiveViewEvents = mxdoc.FocusMap
                activeView.Refresh()
                activeView = Nothing
                mxdoc = Nothing
            End If
        Catch ex As Exception
            m_enabled = False
            Dim errMsg As String = ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546)
            Dim msgResult As MsgBoxResult = MsgBox(errMsg)
        Finally
            MapHelpers.ETReleaseObject(mxdoc)
            MapHelpers.ETReleaseObject(activeView)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the editor's start of editing; a failure here shows a message and leaves m_enabled
    ''' unchanged.
    ''' </summary>
    Private Sub UpdateEnabled() Handles m_pEditorEvents.OnStartEditing
        ' Enable...

        Try
            m_enabled = GeoHelper.IsAvailable(ResourceStrings.GetString(4537), False, True)
        Catch ex As Exception
            Dim errMsg As String = ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629)
            Dim msgResult As MsgBoxResult = MsgBox(errMsg)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        'Get the active view and run Refresh
        Dim mxdoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = Nothing
        Dim activeView As ESRI.ArcGIS.Carto.IActiveView = Nothing

        Try
            ' The flip happens first, and the empty Catch keeps it even if the refresh fails.
            m_checked = Not m_checked
            Dim hookHelper As ESRI.ArcGIS.Framework.IApplication = CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.IApplication)
            mxdoc = CType(hookHelper.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            activeView = CType(mxdoc.FocusMap, ESRI.ArcGIS.Carto.IActiveView)
            ' Only turning on hooks the map; after turning off, the handler stays attached and the
            ' m_checked test in OnAfterDraw stops any drawing.
            If m_checked Then
                m_pActiveViewEvents = CType(mxdoc.FocusMap, ESRI.ArcGIS.Carto.Map)
            End If
            ' The refresh redraws the map, which raises AfterDraw and draws or clears the markers.
            activeView.Refresh()
        Catch Ex As Exception
            ' Ничего не делать
        Finally
            MapHelpers.ETReleaseObject(mxdoc)
            MapHelpers.ETReleaseObject(activeView)
        End Try
    End Sub

    ''' <summary>
    ''' AfterDraw fires for every draw phase, so the phase is filtered below.
    ''' </summary>
    Private Sub OnAfterDraw(ByVal display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Dim hr As Long
        Dim mxdoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = Nothing
        Dim mapdoc As IMap = Nothing
        Dim activeView As ESRI.ArcGIS.Carto.IActiveView
        Dim pCnvTr As IDisplayTransformation
        Dim visibleBounds As IEnvelope
        Dim editLayer As IEditLayers
        Dim playerClass As IFeatureLayer
        Dim anPnts As IPointCollection
        Dim newPoint As IPoint
        Dim geoDataset As IGeoDataset
        Dim layerSR As ISpatialReference
        Try
            ' Проверить нагрузку
            If MapSession.GenFunRunner Is Nothing Then
                ' The runner is created once and kept in MapSession for later draws.
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If
            If phase = esriViewDrawPhase.esriViewGeography And m_checked Then
                Dim hookHelper As ESRI.ArcGIS.Framework.IApplication
                hookHelper = CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.IApplication)
                mxdoc = hookHelper.Document

                activeView = mxdoc.FocusMap

                ' Setting up the canvas object
                pCnvTr = display.DisplayTransformation

                ' Create marker symbol
                Dim nanMarker As ISimpleMarkerSymbol
                nanMarker = New SimpleMarkerSymbol
                nanMarker.Style = esriSimpleMarkerStyle.esriSMSCircle
                Dim nanMarkerSize As Double = 7
                ' With a reference scale, the 7-point size is compared with map units per device
                ' pixel: visible width 14000 over a frame 1000 pixels wide gives 14, which exceeds
                ' 7, so the size becomes 15.4.
                If mxdoc.FocusMap.ReferenceScale > 0 Then
                    Dim TempRect As tagRECT = pCnvTr.DeviceFrame
                    ' This value is right minus left of the device frame, which is the width in
                    ' pixels.
                    Dim TempPixelHeight As Long = TempRect.right - TempRect.left
                    Dim ReferenceScale As Double
                    visibleBounds = pCnvTr.VisibleBounds
                    ReferenceScale = visibleBounds.Width
                    Dim TempPixelScale As Double = ReferenceScale / TempPixelHeight
                    If nanMarkerSize < TempPixelScale Then
                        nanMarkerSize = TempPixelScale * 1.1
                    End If
                End If

                nanMarker.Size = nanMarkerSize
                nanMarker.Angle = 0
                Dim myColor As IRgbColor
                myColor = New RgbColor
                myColor.Red = 255
                myColor.Green = 0
                myColor.Blue = 0
                nanMarker.Color = myColor

                'Check if there is a current layer
                editLayer = CType(m_pEditor, IEditLayers)
                ' With no current edit layer, the toggle turns itself off and nothing is drawn;
                ' Finally still releases objects.
                playerClass = editLayer.CurrentLayer
                If playerClass Is Nothing Then
                    m_checked = False
                    Exit Sub
                End If
                'Get the layer class
                Dim getLayerClass As IFeatureClass
                getLayerClass = playerClass.FeatureClass
                ' The layer's spatial reference is taken here because the returned points are
                ' tagged with it before they are projected.
                geoDataset = playerClass
                layerSR = geoDataset.SpatialReference
                mapdoc = mxdoc.FocusMap
                geoDataset = playerClass
                layerSR = geoDataset.SpatialReference
                mapdoc = mxdoc.FocusMap

                ' A hidden layer draws nothing but leaves the toggle on; a visible one gets its
                ' point collection from ET_AnalyseNaNs on the shared runner.
                If playerClass.Visible Then
                    ' Set references
                    anPnts = CType(MapSession.GenFunRunner, GenFunRuntime._TGTEGenFunRun).ET_AnalyseNaNs(activeView, playerClass, layerSR, m_checked)
                    ' No collection means nothing to draw for this pass.
                    If anPnts Is Nothing Then
                        Exit Sub
                    End If
                    ' With zero points the upper bound is -1, so the loop body never runs.
                    Dim nPoints As Integer = anPnts.PointCount - 1
                    Dim i As Integer
                    For i = 0 To nPoints
                        newPoint = anPnts.Point(i)
                        ' Empty points are skipped; a point that becomes empty after projection
                        ' into the map's spatial reference is skipped as well.
                        If newPoint.IsEmpty = False Then
                            newPoint.SpatialReference = layerSR
                            newPoint.Project(mapdoc.SpatialReference)
                            If newPoint.IsEmpty = False Then
                                display.SetSymbol(nanMarker)
                                display.DrawPoint(newPoint)
                            End If
                        End If
                    Next
                End If
            Else
                Exit Sub
            End If
        Catch Ex As Exception
            ' The message joins resource strings with the error number, description and source.
            Dim errMsg As String = ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(12706) & hr & ResourceStrings.GetString(12713) & Err.Source & ResourceStrings.GetString(12722)
            Dim msgResult As MsgBoxResult = MsgBox(errMsg)
        Finally
            ' The COM references are released, and the other locals are cleared, whether the draw
            ' succeeded, exited early or failed.
            MapHelpers.ETReleaseObject(mxdoc)
            MapHelpers.ETReleaseObject(mapdoc)
            activeView = Nothing
            playerClass = Nothing
            editLayer = Nothing
            pCnvTr = Nothing
            visibleBounds = Nothing
            newPoint = Nothing
            anPnts = Nothing
            geoDataset = Nothing
            layerSR = Nothing
        End Try
    End Sub

End Class
End Namespace
