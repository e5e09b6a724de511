' Provides an ArcMap toolbar command that switches an overlay of vertex markers on and off for one
' configured feature layer. OnClick flips the drawing flag and, when turning it on, hooks the
' focus map's AfterDraw event. It also makes sure a layer name is stored in the settings,
' prompting for one if the named layer is not found. ET_DrawVertices then runs after each map
' draw. It asks the shared GenFunRunner for the layer's vertices, projects each one into the map's
' spatial reference and draws it with a marker built from the settings. RefreshVerticesLayer
' re-hooks the new document's map so the overlay carries over when a new document is opened.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor

Imports Support
Imports System.Runtime.InteropServices

Namespace EvdaTo
''' <summary>
''' Exposed to COM with fixed GUIDs so ArcMap can create the command by ProgId and list it among its
''' commands.
''' </summary>
<ComClass(ETDrawVertices.ClassId, ETDrawVertices.InterfaceId, ETDrawVertices.EventsId), _
 ProgId("RenveTia10.ETDrawVertices")> _
Public NotInheritable Class ETDrawVertices
Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "4f544e06-6f34-4677-8471-d536d5bf9de2"
    Public Const InterfaceId As String = "7bf18710-b10d-4215-95c6-870db6e1e170"
    Public Const EventsId As String = "5cb675da-ab99-45f1-94da-b7773023602f"
#End Region

    Private pEditor As IEditor
#Region "Class Declarations"
    Private WithEvents m_pEditorEvents As Editor
    Private WithEvents m_pActiveViewEvents As Map
    Private m_bLicenceInitialised As Boolean
    Private m_bDrawVertices As Boolean
#End Region


    ''' <summary>
    ''' Each instance adds a weak reference to this shared list, so the list does not keep commands
    ''' alive; the SyncLock guards concurrent construction.
    ''' </summary>
    Private Shared s_refs As List(Of WeakReference) = New List(Of WeakReference)()

    Public Sub New()
        MyBase.New()
        SyncLock s_refs
            s_refs.Add(New WeakReference(Me))
        End SyncLock
        ' Caption, message and tooltip share one resource string; category and name come from
        ' separate entries.
        MyBase.m_category = ResourceStrings.GetString(71)
        MyBase.m_caption = ResourceStrings.GetString(13459)
        MyBase.m_message = ResourceStrings.GetString(13459)
        MyBase.m_toolTip = ResourceStrings.GetString(13459)
        MyBase.m_name = ResourceStrings.GetString(13486)
        MyBase.m_helpID = 1029
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.draw_vertices1
    End Sub

    ''' <summary>
    ''' Called by COM registration (regasm); it adds the class to the ArcMap command category so it
    ''' appears in the customize dialog.
    ''' </summary>
    <ComRegisterFunctionAttribute(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunctionAttribute(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' The registry key is built by formatting resource string 1 with the type's GUID; the same key
    ''' is used to unregister.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(sKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(sKey)
    End Sub


    ''' <summary>
    ''' ArcMap passes the application as the hook. Only an IMxApplication is accepted, and it is
    ''' stored in MapSession because the draw handler reads the application from there rather than
    ''' from this command.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = CType(hook, IMxApplication)
                    Me.pEditor = EditorAccess.ETGetEditor()
                    m_pEditorEvents = CType(pEditor, Editor)
                    ' Subscribing to NewDocument lets the AfterDraw hook move to the new
                    ' document's focus map, since the old Map object no longer draws.
                    AddHandler CType(CType(hook, IApplication).Document, IDocumentEvents_Event).NewDocument, AddressOf RefreshVerticesLayer
                End If
            End If
        Catch ex As Exception
            MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try
    End Sub

    ''' <summary>
    ''' The command is always clickable; whether it is pressed is reported by Checked.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Dim bRet As Boolean = True

            Return bRet
        End Get
    End Property

    ''' <summary>
    ''' Mirrors the toggle flag so ArcMap shows the button as pressed while vertices are being
    ''' drawn.
    ''' </summary>
    Public Overrides ReadOnly Property Checked() As Boolean
        Get
            Return m_bDrawVertices
        End Get
    End Property
    ''' <summary>
    ''' Runs on NewDocument. The license flag is refreshed each time, but the map is only re-hooked
    ''' and redrawn if drawing was already switched on.
    ''' </summary>
    Private Sub RefreshVerticesLayer()
        Dim pMxDoc As IMxDocument = Nothing
        Dim pActiveView As IActiveView
        Dim clz As Object
        pActiveView = Nothing
        Try
            m_bLicenceInitialised = GeoHelper.CheckLicense(ResourceStrings.GetString(3078))

            If m_bDrawVertices = True Then
                Dim pApp As IApplication
                pApp = CType(MapSession.MxApplication, IApplication)
                pMxDoc = CType(pApp.Document, IMxDocument)
                pActiveView = CType(pMxDoc.FocusMap, IActiveView)
                'Save the Map
                m_pActiveViewEvents = CType(pMxDoc.FocusMap, Map)
                pActiveView.Refresh()
            End If

            pActiveView = Nothing
            pMxDoc = Nothing
        Catch ex As Exception
            m_bLicenceInitialised = False
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546), , Nothing)
        Finally
            ' COM references are released through the shared helper in Finally, so it happens on
            ' both the success path and the error path.
            clz = pMxDoc
            MapHelpers.ETReleaseObject(clz)
            clz = pActiveView
            MapHelpers.ETReleaseObject(clz)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the license flag from the same license check that RefreshVerticesLayer uses.
    ''' </summary>
    Private Sub pNORTENIXCmdHook_OnLicensed()
        Try
            'validates for license
            'set the module level license validation flag...used thru'out
            m_bLicenceInitialised = GeoHelper.CheckLicense(ResourceStrings.GetString(3078))
        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629), , Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the overlay and forces a redraw so the change shows at once; ET_DrawVertices reads
    ''' the flag during that redraw.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pMxDoc As IMxDocument = Nothing
        Dim pActiveView As IActiveView
        Dim clz As Object
        pActiveView = Nothing
        Try
            ' Toggle the on/off flag
            m_bDrawVertices = Not m_bDrawVertices
            Dim pApp As IApplication
            pApp = CType(MapSession.MxApplication, IApplication)
            pMxDoc = CType(pApp.Document, IMxDocument)
            pActiveView = CType(pMxDoc.FocusMap, IActiveView)
            Dim bounds As IEnvelope
            ' The current extent is taken before any prompt so it can be passed to the layer-name
            ' dialog.
            bounds = pActiveView.Extent

            If m_bDrawVertices = True Then 'note - the state is reversed
                'Save the Map
                m_pActiveViewEvents = CType(pMxDoc.FocusMap, Map)
                Dim strLayerName As String
                strLayerName = SettingsAccessor.Settings.VerticesLayer
                Dim pFeatLayer As IFeatureLayer
                ' The layer is looked up by its display name in the settings; the prompt only
                ' appears when no layer by that name is found.
                pFeatLayer = GeoHelper.ETGetLayerByName(strLayerName)
                If pFeatLayer Is Nothing Then
                    Dim frmLayerForm As New PromptDialog
                    Dim strInputValue As String = frmLayerForm.getModalResult( _
                                                    ResourceStrings.GetString(13459), _
                                                    ResourceStrings.GetString(4059), _
                                                    ResourceStrings.GetString(4059), _
                                                    bounds, _
                                                    ResourceStrings.GetString(4084), False, False)
                    frmLayerForm.Dispose()
                    ' An empty answer falls back to the default name from resource 4059, so a name
                    ' is always stored. The entered name is saved without checking that such a
                    ' layer exists.
                    If Len(strInputValue) > 0 Then
                        SettingsAccessor.Settings.VerticesLayer = strInputValue
                    Else
                        SettingsAccessor.Settings.VerticesLayer = ResourceStrings.GetString(4059)
                    End If
                    SettingsAccessor.Settings.Save()
                End If
            End If
            ' Refresh runs in both directions: switching on draws the markers and switching off
            ' redraws the map without them.
            pActiveView.Refresh()

        Catch
        Finally
            clz = pMxDoc
            MapHelpers.ETReleaseObject(clz)
            clz = pActiveView
            MapHelpers.ETReleaseObject(clz)
        End Try
    End Sub


    ''' <summary>
    ''' Handles every AfterDraw phase of the hooked map, so it is called several times per refresh
    ''' and must filter by phase.
    ''' </summary>
    Private Sub ET_DrawVertices(ByVal pDisp As IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw

        Dim lSubPhase As Long
        Dim pEnvelope As IEnvelope
        Dim pDispRect As tagRECT
        Dim lScreenWidth As Long
        Dim lScreenHeight As Double
        Dim pGeoDataset As IGeoDataset
        Dim lGeometryIndex As Integer
        Dim pEditLayers As IEditLayers
        Dim pPointCollection As IPointCollection
        Dim pMxDoc1 As IMxDocument = Nothing
        Dim pActiveView As IActiveView
        Dim pDisplayTransformation As IDisplayTransformation
        Dim pFeatLayer As IFeatureLayer
        Dim pFeatSR As ISpatialReference
        Dim pActiveDataFrame As IMap = Nothing
        Dim pOutPt As IPoint
        Dim clz As Object
        Try

            ' The vertex extractor is created lazily on the first draw callback and then shared
            ' through MapSession.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If
            ' Drawing only in the geography phase puts the markers on once per refresh, directly
            ' after the layers themselves are drawn.
            If phase = esriViewDrawPhase.esriViewGeography And m_bDrawVertices = True Then

                Dim pApp As IApplication
                pApp = CType(MapSession.MxApplication, IApplication)
                pMxDoc1 = CType(pApp.Document, IMxDocument)
                pActiveView = CType(pMxDoc1.FocusMap, IActiveView)
                pDisplayTransformation = pDisp.DisplayTransformation
                Dim pSimpleMarkerSymbol As ISimpleMarkerSymbol = New SimpleMarkerSymbol

                Dim pVertexMarker As String = SettingsAccessor.Settings.VertexMarker

                ' The setting is compared with localized marker names. A value matching none of
                ' the four keeps the SimpleMarkerSymbol's default style.
                Select Case pVertexMarker
                    Case ResourceStrings.GetString(13204)
                        pSimpleMarkerSymbol.Style = esriSimpleMarkerStyle.esriSMSSquare
                    Case ResourceStrings.GetString(13217)
                        pSimpleMarkerSymbol.Style = esriSimpleMarkerStyle.esriSMSCircle
                    Case ResourceStrings.GetString(13230)
                        pSimpleMarkerSymbol.Style = esriSimpleMarkerStyle.esriSMSDiamond
                    Case ResourceStrings.GetString(13245)
                        pSimpleMarkerSymbol.Style = esriSimpleMarkerStyle.esriSMSCross
                End Select

                ' Make the marker relatively sized when a reference scale is set
                Dim pVertexSize As Double
                pVertexSize = SettingsAccessor.Settings.VertexSize

                ' With a reference scale set, the marker is kept at least about one pixel in map
                ' units. For example, a visible width of 5000 units across 1000 pixels gives 5
                ' units per pixel, so a configured size of 3 becomes 5.5.
                If pMxDoc1.FocusMap.ReferenceScale > 0 Then
                    pDispRect = pDisplayTransformation.DeviceFrame
                    lScreenWidth = CType(pDispRect.right - pDispRect.left, Long)
                    pEnvelope = pDisplayTransformation.VisibleBounds
                    ' The visible bounds width, in map units, is stored in lScreenHeight and
                    ' divided by the device frame's pixel width.
                    lScreenHeight = pEnvelope.Width
                    Dim dblUnitsPerPixel As Double = lScreenHeight / lScreenWidth
                    If pVertexSize < dblUnitsPerPixel Then
                        pVertexSize = dblUnitsPerPixel * 1.1
                    End If
                End If

                pSimpleMarkerSymbol.Size = pVertexSize
                pSimpleMarkerSymbol.Angle = 0

                Dim pRGBColor As IRgbColor = New RgbColor
                ' Only the red, green and blue channels of the settings color are copied, so any
                ' alpha in it is ignored.
                pRGBColor.Red = SettingsAccessor.Settings.VertexColor.R
                pRGBColor.Green = SettingsAccessor.Settings.VertexColor.G
                pRGBColor.Blue = SettingsAccessor.Settings.VertexColor.B
                pSimpleMarkerSymbol.Color = pRGBColor

                Dim lMaxVertices As Integer

                ' The cap comes from the settings and is passed to ET_GetVertices, which decides
                ' how many points it returns.
                lMaxVertices = SettingsAccessor.Settings.MaxVertices

                Dim strLayerName As String
                strLayerName = SettingsAccessor.Settings.VerticesLayer

                pFeatLayer = GeoHelper.ETGetLayerByName(strLayerName)

                ' Leaving when the configured layer is missing skips drawing without an error;
                ' OnClick is where the name gets set.
                If pFeatLayer Is Nothing Then
                    Exit Sub
                End If

                pGeoDataset = CType(pFeatLayer, IGeoDataset)
                pFeatSR = pGeoDataset.SpatialReference

                pActiveDataFrame = pMxDoc1.FocusMap
                If pFeatLayer.Visible = True Then
                    ' The extractor is given the view, the layer, its spatial reference, the flag
                    ' and the cap. A Nothing result draws nothing.
                    pPointCollection = CType(MapSession.GenFunRunner, GenFunRuntime._TGTEGenFunRun).ET_GetVertices(pActiveView, pFeatLayer, pFeatSR, m_bDrawVertices, lMaxVertices)
                    If pPointCollection Is Nothing Then
                        Exit Sub
                    End If
                    For lGeometryIndex = 0 To pPointCollection.PointCount - 1
                        pOutPt = pPointCollection.Point(lGeometryIndex)
                        If pOutPt.IsEmpty = False Then
                            ' The returned points are assigned the layer's spatial reference
                            ' before projecting, so Project converts from layer coordinates into
                            ' the data frame's coordinates.
                            pOutPt.SpatialReference = pFeatSR
                            pOutPt.Project(pActiveDataFrame.SpatialReference)
                            ' A point that projects to empty, such as one outside the target
                            ' system's valid area, is skipped instead of being drawn.
                            If Not pOutPt.IsEmpty Then
                                pDisp.SetSymbol(CType(pSimpleMarkerSymbol, ISymbol))
                                pDisp.DrawPoint(pOutPt)
                            End If
                        End If
                    Next

                End If
            End If
        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(12706) & lSubPhase & ResourceStrings.GetString(12713) & Err.Source & ResourceStrings.GetString(12722), , Nothing)

        Finally
            ' Only the document and map go through ETReleaseObject; the other locals are just set
            ' to Nothing.
            clz = pMxDoc1
            MapHelpers.ETReleaseObject(clz)
            clz = pActiveDataFrame
            MapHelpers.ETReleaseObject(clz)
            pActiveView = Nothing
            pFeatLayer = Nothing
            pEditLayers = Nothing
            pDisplayTransformation = Nothing
            pEnvelope = Nothing
            pOutPt = Nothing
            pPointCollection = Nothing
            pGeoDataset = Nothing
            pFeatSR = Nothing
        End Try
    End Sub

End Class
End Namespace
