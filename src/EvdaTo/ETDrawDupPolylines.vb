' Implements an ArcMap toggle command that, while an edit session is active, draws duplicate
' polylines found in the current edit layer on top of the map. OnCreate stores the application,
' obtains the editor and subscribes to document events. The new- and open-document handlers
' recompute whether the command is enabled. OnClick flips the checked flag and, when it turns on,
' hooks the focus map's AfterDraw event. The AfterDraw handler then asks the shared GenFunRunner
' for duplicate geometries on every geography-phase redraw and paints them with a symbol built
' from the user settings.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports GenFunRuntime
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Display
Imports System.Drawing
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Carto
Imports Support

Namespace EvdaTo
<ComClass(ETDrawDupPolylines.ClassId, ETDrawDupPolylines.InterfaceId, ETDrawDupPolylines.EventsId), _
 ProgId("RenveTia10.ETDrawDupPolylines")> _
Public NotInheritable Class ETDrawDupPolylines
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs feed the ComClass attribute and the CLSID registry key built during
    ''' registration, so changing one orphans any existing registration.
    ''' </summary>
    Public Const ClassId As String = "9d432cde-1018-45d8-b65a-9dca449ebae1"
    Public Const InterfaceId As String = "c214f161-be6d-4d79-998b-768858397ec5"
    Public Const EventsId As String = "cfe6ba8b-d3a4-4b09-8368-75747caebbeb"
#End Region

    ''' <summary>
    ''' Set in OnCreate and read in AfterDraw, both for the edit-state check and, cast to
    ''' IEditLayers, for the current edit layer.
    ''' </summary>
    Private m_pEditor As IEditor

    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' Assigning a map to this WithEvents field attaches the AfterDraw handler to that map, and
    ''' assigning another map moves it there.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map

    ''' <summary>
    ''' Recomputed on every new or opened document; the Enabled property returns this flag directly.
    ''' </summary>
    Dim m_bEnabled As Boolean
    ''' <summary>
    ''' Toggled by OnClick and cleared by AfterDraw when there is no current edit layer.
    ''' </summary>
    Dim m_bChecked As Boolean


#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces emit literal braces, giving "HKEY_CLASSES_ROOT\CLSID\{9d432cde-...}".
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' MxCommands.Register places the class key in the ArcMap commands component category so it
        ' appears among the available commands.
        MxCommands.Register(sKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(sKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Caption, message and tooltip share one resource string; the category, name, bitmap and help
    ''' settings are the BaseCommand fields that ArcMap reads.
    ''' </summary>
    Public Sub New()
        m_category = My.Resources.ETGeoWizards
        m_caption = My.Resources.ET102_72      'localizable text
        m_message = My.Resources.ET102_72      'localizable text 
        m_toolTip = My.Resources.ET102_72      'localizable text
        m_name = My.Resources.ET102_73
        m_helpID = 1028
        m_helpFile = MapSession.HelpFilePath

        m_bitmap = ImageResources.dupPolylines1

    End Sub

    '**************************************************************************************************
    '* Enabled
    '**************************************************************************************************
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Enabled = m_bEnabled
        End Get
    End Property

    '**************************************************************************************************
    '* Checked
    '**************************************************************************************************
    Public Overrides ReadOnly Property Checked() As Boolean
        Get
            ' A disabled command never shows as checked, even while m_bChecked is still true.
            If m_bEnabled = True Then
                Checked = m_bChecked
            Else
                Checked = False
            End If

        End Get
    End Property


    '***************************************************************************************************
    '* OnCreate
    '*
    '* Description: Purpose is to get AppROT and instantiate EditObject
    '* Inputs: Application
    '* Output: None
    '***************************************************************************************************
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            'Get the m_pApplication object.
            If Not hook Is Nothing Then
                ' Only an ArcMap application hook is accepted; any other host leaves the command
                ' disabled.
                If (TypeOf (hook) Is IMxApplication) = True Then
                    MapSession.MxApplication = hook
                    m_pEditor = EditorAccess.GetEditor()

                    'Edit Events hooked up to this object
                    'the editor object will control when this object can be enabled.
                    m_pEditorEvents = m_pEditor
                    ' Both document events are hooked so that the enabled state is re-evaluated
                    ' for each new or opened document.
                    AddHandler CType(CType(hook, IApplication).Document, IDocumentEvents_Event).NewDocument, AddressOf IDocumentEvents_NewDocument
                    AddHandler CType(CType(hook, IApplication).Document, IDocumentEvents_Event).OpenDocument, AddressOf IDocumentEvents_OpenDocument
                    ' m_bEnabled is still False here until a document event runs; the Enabled
                    ' override reads m_bEnabled, not m_enabled.
                    m_enabled = m_bEnabled
                Else
                    m_enabled = False
                End If
            End If
        Catch ex As Exception
            ' Err is populated from the caught exception, so Err.Description carries its message.
            Dim Msg As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly, My.Resources.ETGeoWizards)
        End Try
    End Sub

    Private Sub IDocumentEvents_NewDocument()
        Dim pMxDoc As IMxDocument = Nothing
        Dim pActiveView As IActiveView = Nothing
        Try
            ' The enabled state comes entirely from GeoHelper.CheckForMenu for this resource key.
            m_bEnabled = GeoHelper.CheckForMenu(My.Resources.ET102_20)
            ' When the overlay was left on, the new document's focus map is hooked again and
            ' refreshed so that drawing continues there.
            If m_bChecked = True Then
                Dim pApp As IApplication = MapSession.MxApplication
                pMxDoc = pApp.Document
                pActiveView = pMxDoc.FocusMap
                m_pActiveViewEvents = pMxDoc.FocusMap
                pActiveView.Refresh()
                pActiveView = Nothing
                pMxDoc = Nothing
            End If
        Catch ex As Exception
            ' Any failure disables the command before the error details are shown.
            m_bEnabled = False
            MsgBox(My.Resources.ET102_297 & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & My.Resources.ET102_300, MsgBoxStyle.OkOnly)
        Finally
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pActiveView)
        End Try

    End Sub

    Private Sub IDocumentEvents_OpenDocument()
        Try
            ' Unlike NewDocument, this handler only recomputes the enabled state and does not
            ' re-hook map events.
            m_bEnabled = GeoHelper.CheckForMenu(My.Resources.ET102_20)
        Catch ex As Exception
            Dim Msg As MsgBoxResult = MsgBox(My.Resources.ET102_297 & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & My.Resources.ET102_301, MsgBoxStyle.OkOnly)
        End Try

    End Sub

    '**************************************************************************************************
    '* OnClick
    '**************************************************************************************************
    Public Overrides Sub OnClick()
        Dim pMxDoc As IMxDocument = Nothing
        Dim pActiveView As IActiveView = Nothing
        ' Errors in this block are swallowed silently by the empty Catch.
        Try
            ' The flag flips before the refresh so the redraw sees the new state; after
            ' unchecking, the map stays hooked, but AfterDraw draws nothing, so the refresh clears
            ' the overlay.
            m_bChecked = Not m_bChecked
            Dim pApp As IApplication = MapSession.MxApplication
            pMxDoc = pApp.Document
            pActiveView = pMxDoc.FocusMap
            If m_bChecked = True Then
                m_pActiveViewEvents = pMxDoc.FocusMap
            End If
            pActiveView.Refresh()
        Catch

        Finally
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pActiveView)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every draw phase of the hooked map; it draws nothing unless an edit session is
    ''' active, the phase is geography and the command is checked.
    ''' </summary>
    Private Sub m_pActiveViewEvents_AfterDraw(ByVal Display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Dim errLoc As Long
        Dim pMxDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pActiveView As IActiveView
        Dim pDispTrans As IDisplayTransformation
        Dim pEnv As IEnvelope
        Dim pEditLayers As IEditLayers
        Dim pFLayer As IFeatureLayer
        Dim pGeoDS As IGeoDataset
        Dim pSpatialRef As ISpatialReference
        Dim pPoly As IPolyline
        Try

            ' The shared runner is created lazily on first use and reused by later redraws.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New TGTEGenFunRunClass
            End If

            'if not editing then exit.
            If m_pEditor.EditState() <> esriEditState.esriStateEditing Then
                ' Outside an edit session there is no current edit layer to scan.
                Exit Sub
            End If

            'Only Draw in phase 2
            If phase = esriViewDrawPhase.esriViewGeography Then
                'Only draw if tool is check but not used since the last refresh.
                If m_bChecked = True Then
                    'codes here are partially copied from the BufferWizard
                    Dim pApp As IApplication = MapSession.MxApplication
                    pMxDoc = pApp.Document

                    pMap = pMxDoc.FocusMap

                    ' pMap and pActiveView both refer to the same focus map, reached through
                    ' different interfaces.
                    pActiveView = pMxDoc.FocusMap
                    Dim pActiveScreenDisp As IScreenDisplay
                    Dim selectRow As Integer

                    ' Drawing goes to the active view's screen display rather than the Display
                    ' argument.
                    pActiveScreenDisp = pActiveView.ScreenDisplay
                    pDispTrans = pActiveScreenDisp.DisplayTransformation

                    'make symbol
                    Dim pLineSymbol As ISimpleLineSymbol
                    pLineSymbol = New SimpleLineSymbol
                    pLineSymbol.Style = esriSimpleLineStyle.esriSLSSolid

                    'base line thickness on DUP_WIDTH 
                    Dim DupWidth As Double
                    Dim screenExtent As Long
                    ' The configured width is used as is unless a reference scale is set.
                    DupWidth = SettingsAccessor.Settings.DupWidth

                    ' With a reference scale, the width is enforced to at least one screen pixel
                    ' expressed in map units.
                    If pMap.ReferenceScale > 0 Then
                        '--adjust for a minimum point width on screen.
                        Dim pDeviceRECT As tagRECT
                        Dim pScreenPointToMapSize As Double

                        pDeviceRECT = pDispTrans.DeviceFrame
                        screenExtent = pDeviceRECT.right - pDeviceRECT.left

                        pEnv = pDispTrans.VisibleBounds
                        Dim VEBounds As Double = pEnv.Width

                        ' Map units per pixel: a visible width of 5000 map units across 1000
                        ' pixels gives 5.
                        pScreenPointToMapSize = VEBounds / screenExtent
                        If DupWidth < pScreenPointToMapSize Then
                            ' Continuing the example, a configured width of 2 becomes 5 × 1.1 =
                            ' 5.5, slightly more than one pixel.
                            DupWidth = pScreenPointToMapSize * 1.1
                        End If
                    End If
                    pLineSymbol.Width = DupWidth

                    Dim pRgbColor As IRgbColor
                    pRgbColor = New RgbColor
                    ' Only the R, G and B parts of the configured colour are copied.
                    pRgbColor.Red = SettingsAccessor.Settings.DupColor.R
                    pRgbColor.Green = SettingsAccessor.Settings.DupColor.G
                    pRgbColor.Blue = SettingsAccessor.Settings.DupColor.B

                    pLineSymbol.Color = pRgbColor

                    pEditLayers = m_pEditor

                    pFLayer = pEditLayers.CurrentLayer

                    If pFLayer Is Nothing Then
                        ' With no current edit layer the command unchecks itself, so it must be
                        ' clicked again after a layer is chosen.
                        m_bChecked = False
                        Exit Sub
                    End If

                    ' The layer's spatial reference is read through IGeoDataset and later assigned
                    ' to each returned geometry.
                    pGeoDS = pFLayer
                    pSpatialRef = pGeoDS.SpatialReference

                    ' The symbol is set once, and every polyline drawn in the loop below uses it.
                    pActiveScreenDisp.SetSymbol(pLineSymbol)
                    Dim pGeomColl As IGeometryCollection
                    If pFLayer.Visible Then
                        'only draw lines, polygon displays too many dup pts.
                        If pFLayer.FeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline Then
                            Dim dFuzzyTol As Double
                            Dim dMaxDups As Integer
                            ' The fuzzy tolerance and maximum duplicate count come straight from
                            ' the settings and are passed to the search unchanged.
                            dFuzzyTol = SettingsAccessor.Settings.Fuzzy
                            dMaxDups = SettingsAccessor.Settings.MaxDups

                            ' The search runs against the active view and the layer's feature
                            ' class and returns its results as one geometry collection.
                            pGeomColl = MapSession.GenFunRunner.ET_FindDupPolylines(pActiveView, pFLayer.FeatureClass, pSpatialRef, _
                                                                          "", dFuzzyTol, dMaxDups, m_bChecked)

                            ' A Nothing result means there is nothing to draw for this redraw.
                            If pGeomColl Is Nothing Then
                                Exit Sub
                            End If
                            For selectRow = 0 To pGeomColl.GeometryCount - 1
                                pPoly = pGeomColl.Geometry(selectRow)
                                ' Each result is tagged with the layer's spatial reference, then
                                ' projected into the map's, so it lines up with the map as drawn.
                                pPoly.SpatialReference = pSpatialRef
                                pPoly.Project(pMap.SpatialReference)
                                pActiveScreenDisp.DrawPolyline(pPoly)
                            Next
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' The message combines the Err number, description and source with the resource text.
            Dim msgResp As MsgBoxResult = MsgBox(My.Resources.ET102_297 & Err.Number & ResourceStrings.GetString(352) _
                                        & Err.Description & "  Location: " & CStr(errLoc) & _
                                           ".  Source: " & Err.Source & ResourceStrings.GetString(13013), MsgBoxStyle.OkOnly)
        Finally
            ' Only the document and map references go through ETReleaseObject; the rest are simply
            ' set to Nothing.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            pActiveView = Nothing
            pFLayer = Nothing
            pEditLayers = Nothing
            pDispTrans = Nothing
            pEnv = Nothing
            pPoly = Nothing
            pGeoDS = Nothing
            pSpatialRef = Nothing
        End Try

    End Sub

End Class
End Namespace
