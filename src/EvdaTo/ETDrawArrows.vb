' Provides an on/off command that, while an edit session is running, draws arrow markers along the
' polyline features of the editor's current layer each time the focus map finishes its geography
' draw phase. OnCreate stores the application, takes the editor and subscribes bind to
' NewDocument. The editor's start-editing event and bind both refresh m_bEnabled from an extension
' check. OnClick flips m_IsChecked, hooks the map's AfterDraw event when switching on, and
' refreshes the view so the handler runs. The drawing itself is done by
' MapSession.GenFunRunner.ET_ArrowPoints, which is created on first use and kept in MapSession,
' where the densify command also uses it.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Math
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports Support

Namespace EvdaTo
''' <summary>
''' ArcMap creates the command through this ProgId and COM class; the three GUID constants below
''' identify the class, its interface and its events, so changing them makes it a different COM
''' class to the registry.
''' </summary>
<ComClass(ETDrawArrows.ClassId, ETDrawArrows.InterfaceId, ETDrawArrows.EventsId)> _
<ProgId("RenveTia10.ETDrawArrows")> _
Public NotInheritable Class ETDrawArrows
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "class GUID"
#Region "class GUID"
    Public Const ClassId As String = "366dc31a-0830-46f3-a0d0-f8f28f644646"
    Public Const InterfaceId As String = "27e6e8f2-13fe-4094-9328-32555b417b78"
    Public Const EventsId As String = "9caae8ac-1bd8-4461-ad4d-2913c1908aa3"
#End Region
#End Region

    ''' <summary>
    ''' Set once in OnCreate; AfterDraw reads its EditState and also uses it as IEditLayers to find
    ''' the current layer.
    ''' </summary>
    Private m_pEditor As IEditor
    ''' <summary>
    ''' Same editor object typed as Editor and declared WithEvents, so that OnStartEditing below is
    ''' raised into this class.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' Assigning a map here moves the AfterDraw subscription to that map; OnClick and bind point it
    ''' at the current focus map.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map
    ''' <summary>
    ''' Result of the extension check and backing value of the Enabled property; it stays False
    ''' until editing starts or a new document is opened.
    ''' </summary>
    Private m_bEnabled As Boolean
    ''' <summary>
    ''' The toggle state; AfterDraw also clears it when the editor has no current layer.
    ''' </summary>
    Private m_IsChecked As Boolean

#Region "Register/Unregister Functions"

    Sub New()
        m_category = ResourceStrings.GetString(71)
        m_caption = ResourceStrings.GetString(12813)
        m_message = ResourceStrings.GetString(12836)
        m_toolTip = ResourceStrings.GetString(12836)
        m_name = ResourceStrings.GetString(12988)
        m_helpID = 1030  'assign number as used in .chm
        m_helpFile = MapSession.HelpFilePath
        m_bitmap = ImageResources.arrow1
    End Sub

    <ComVisible(False)> _
    <ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComVisible(False)> _
    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' Builds the registry key from resource template 1 and the class GUID and registers it in the
    ''' MxCommands category; unregistration uses the same template so both act on the same key.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim strRegisterType As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(strRegisterType)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim strUnregisterType As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(strUnregisterType)
    End Sub
#End Region

    ''' <summary>
    ''' Only an IMxApplication hook sets up the editor and the event wiring; any other hook leaves
    ''' the command disabled.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If hook Is Nothing Then Exit Sub
            If TypeOf hook Is IMxApplication Then
                MapSession.MxApplication = CType(hook, IMxApplication)

                m_pEditor = EditorAccess.GetEditor()
                m_pEditorEvents = CType(m_pEditor, ESRI.ArcGIS.Editor.Editor)
                ' Each new document runs bind, which re-reads the enabled state and rehooks
                ' AfterDraw to the new document's focus map if the toggle is on.
                AddHandler CType(CType(hook, IApplication).Document, IDocumentEvents_Event).NewDocument, AddressOf bind

                ' m_bEnabled still holds its default False here; the overridden Enabled property
                ' reads m_bEnabled directly, so later changes take effect without updating
                ' m_enabled.
                m_enabled = m_bEnabled

            Else
                m_enabled = False
            End If

        Catch ex As Exception
            ' Err is filled from the caught exception, so its description is what the user sees.
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(71))
        End Try
    End Sub
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bEnabled
        End Get

    End Property
    ''' <summary>
    ''' Reports the toggle only while enabled, so a disabled command never looks pressed, though
    ''' m_IsChecked keeps its value and shows again once the command is enabled.
    ''' </summary>
    Public Overrides ReadOnly Property Checked() As Boolean
        Get
            If m_bEnabled = True Then
                Return m_IsChecked
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Exceptions here set m_bEnabled to False, so a failing check or rebinding disables the
    ''' command.
    ''' </summary>
    Private Sub bind()
        Dim pApp As IApplication
        Dim pMxDoc As IMxDocument = Nothing
        Dim pActiveView As IActiveView = Nothing
        Try
            'Get the Enabled state
            m_bEnabled = GeoHelper.GetExtCheck(ResourceStrings.GetString(3078))
            If m_IsChecked = True Then
                pApp = MapSession.MxApplication
                pMxDoc = pApp.Document
                pActiveView = pMxDoc.FocusMap
                ' Rehooking is needed because the WithEvents field still points at the previous
                ' document's map; the Refresh below then redraws so arrows appear at once.
                m_pActiveViewEvents = CType(pMxDoc.FocusMap, ESRI.ArcGIS.Carto.Map)

                pActiveView.Refresh()

                pActiveView = Nothing
                pMxDoc = Nothing
            End If
        Catch ex As Exception
            m_bEnabled = False
            MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & _
                   ResourceStrings.GetString(352) & Err.Description & _
                   ResourceStrings.GetString(357) & Err.Source & _
                   ResourceStrings.GetString(4546), MsgBoxStyle.OkOnly, Nothing)
        Finally
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pActiveView)
        End Try
    End Sub
    ''' <summary>
    ''' The enabled state is refreshed only on start of editing; AfterDraw checks EditState on its
    ''' own, so nothing is drawn after editing stops.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Try
            'Get the Enabled state
            m_bEnabled = GeoHelper.GetExtCheck(ResourceStrings.GetString(3078))
        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & _
                   ResourceStrings.GetString(352) & Err.Description & _
                   ResourceStrings.GetString(357) & Err.Source & _
                   ResourceStrings.GetString(4629), MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Switching off leaves the AfterDraw subscription in place; the handler tests m_IsChecked and
    ''' draws nothing, and the Refresh clears the arrows already shown. Errors here are swallowed by
    ''' the empty Catch.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pApp As IApplication
        Dim pMxDoc As IMxDocument = Nothing
        Dim pActiveView As IActiveView = Nothing

        Try
            m_IsChecked = Not m_IsChecked

            pApp = MapSession.MxApplication
            pMxDoc = pApp.Document
            pActiveView = pMxDoc.FocusMap

            If m_IsChecked = True Then
                m_pActiveViewEvents = CType(pMxDoc.FocusMap, ESRI.ArcGIS.Carto.Map)
            End If
            pActiveView.Refresh()

        Catch

        Finally
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pActiveView)
        End Try
    End Sub

    ''' <summary>
    ''' Raised for every draw phase of the hooked map; arrows are drawn only in the geography phase,
    ''' only while editing and only when the toggle is on.
    ''' </summary>
    Private Sub m_pActiveViewEvents_AfterDraw(ByVal display As IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Dim lngCount As Long
        Dim pGeoDataset As IGeoDataset
        Dim pPtColl As IPointCollection
        Dim pPoint As IPoint
        Dim pActiveView As IActiveView
        Dim pRgbCol As IRgbColor
        Dim pArrowMark As IArrowMarkerSymbol
        Dim pMarkSymbl As IMarkerSymbol
        Dim pDispTrans As IDisplayTransformation
        Dim pDispRect As tagRECT
        Dim pVisBounds As IEnvelope
        Dim lWidthPixel As Long
        Dim dWidthReal As Double
        Dim dUnitsXpix As Double
        Dim dArrowSize As Double
        Dim iMaxArrows As Integer
        Dim pEditLayers As IEditLayers
        Dim pSpatRef As ISpatialReference
        Dim pFeatLayer As IFeatureLayer
        Dim pMap As IMap = Nothing
        Dim pMxDoc As IMxDocument = Nothing
        Dim sArrowsLocation As String
        Dim dLocation As Double
        Dim bRes As Boolean
        Dim pFeatLay As IFeatureLayer
        Dim pFeatCls As IFeatureClass
        Dim sWhereClause As String
        Dim pApp As IApplication

        Try
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If

            ' Leaves before any drawing work whenever no edit session is running.
            If m_pEditor.EditState <> esriEditState.esriStateEditing Then Exit Sub

            If phase = esriViewDrawPhase.esriViewGeography And m_IsChecked = True Then
                pApp = MapSession.MxApplication
                pMxDoc = pApp.Document
                pActiveView = pMxDoc.FocusMap
                pDispTrans = display.DisplayTransformation
                pRgbCol = New RgbColor
                pRgbCol.Red = SettingsAccessor.Settings.ArrowsColor.R
                pRgbCol.Green = SettingsAccessor.Settings.ArrowsColor.G
                pRgbCol.Blue = SettingsAccessor.Settings.ArrowsColor.B
                pArrowMark = New ArrowMarkerSymbol
                pArrowMark.Style = esriArrowMarkerStyle.esriAMSPlain
                dArrowSize = SettingsAccessor.Settings.ArrowsSize

                iMaxArrows = CInt(SettingsAccessor.Settings.MaxArrows)
                sArrowsLocation = SettingsAccessor.Settings.ArrowsLocation

                ' A setting equal to resource 12660 passes 1 as the location, and any other value,
                ' empty included, passes 0.5 to ET_ArrowPoints.
                If sArrowsLocation = ResourceStrings.GetString(12660) Then
                    dLocation = 1
                Else
                    dLocation = 0.5
                End If

                ' With a reference scale set, the arrow size is kept at least two device pixels in
                ' map units. Example: a visible width of 1000 units over a 500-pixel device frame
                ' gives 2 units per pixel, so a size of 3 is raised to 4 while a size of 10 stays.
                If pMxDoc.FocusMap.ReferenceScale > 0 Then
                    pDispRect = pDispTrans.DeviceFrame
                    lWidthPixel = (pDispRect.right - pDispRect.left)

                    pVisBounds = pDispTrans.VisibleBounds

                    dWidthReal = pVisBounds.Width
                    dUnitsXpix = dWidthReal / lWidthPixel
                    'arrowsize should be arrow_in_mm/(1000*0.0254*96)/factor
                    If (dArrowSize < 2 * dUnitsXpix) Then
                        dArrowSize = 2 * dUnitsXpix
                    End If
                End If

                pArrowMark.Size = dArrowSize
                pArrowMark.Color = pRgbCol
                ' pMarkSymbl is the same symbol object seen as IMarkerSymbol; ET_ArrowPoints
                ' receives it both ways.
                pMarkSymbl = pArrowMark

                pEditLayers = m_pEditor
                pFeatLayer = pEditLayers.CurrentLayer
                ' With no current edit layer the toggle switches itself off, so later redraws skip
                ' drawing until the user clicks again.
                If pFeatLayer Is Nothing Then
                    m_IsChecked = False
                    Exit Sub
                End If
                pGeoDataset = pFeatLayer
                pSpatRef = pGeoDataset.SpatialReference
                pMap = pMxDoc.FocusMap

                ' Only a visible layer with polyline geometry gets arrows; any other layer draws
                ' nothing.
                If pFeatLayer.Visible = True Then
                    If pFeatLayer.FeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline Then
                        pFeatLay = pFeatLayer
                        pFeatCls = pFeatLay.FeatureClass
                        sWhereClause = ResourceStrings.GetString(12691)

                        ' Receives the layer's spatial reference, a where clause from resource
                        ' 12691, the maximum arrow count and the location; its Boolean result is
                        ' stored in bRes.
                        bRes = MapSession.GenFunRunner.ET_ArrowPoints(pActiveView, _
                                           pFeatCls, pSpatRef, _
                                           sWhereClause, _
                                           m_IsChecked, _
                                           display, pArrowMark, _
                                           pMarkSymbl, iMaxArrows, _
                                           dLocation, MapSession.MxApplication)
                        pFeatLay.FeatureClass = pFeatCls
                    End If
                End If
            End If

        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & _
                   ResourceStrings.GetString(352) & Err.Description & _
                   ResourceStrings.GetString(12706) & CStr(lngCount) & _
                   ResourceStrings.GetString(12713) & Err.Source & _
                   ResourceStrings.GetString(12722), MsgBoxStyle.OkOnly, Nothing)
        Finally
            ' pMap is set only after the current-layer check, so on the earlier exits it is still
            ' Nothing when released here.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            pActiveView = Nothing
            pFeatLayer = Nothing
            pEditLayers = Nothing
            pDispTrans = Nothing
            pVisBounds = Nothing
            pPoint = Nothing
            pPtColl = Nothing
            pGeoDataset = Nothing
            pSpatRef = Nothing
        End Try
    End Sub
End Class
End Namespace
