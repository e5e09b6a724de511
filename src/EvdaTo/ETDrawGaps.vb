' Provides an ArcMap tool that, after the user drags a rectangle, draws the gaps (and, when
' topology is in use, the overlaps) of the current edit layer inside that rectangle. OnCreate
' connects the tool to the editor and to the document's NewDocument event, whose handler runs the
' license check that sets the enabled flag. OnClick caches the focus map's active view, screen
' display and display transformation and subscribes to its AfterDraw event. OnMouseDown depends on
' those cached objects, so the tool must be clicked before a rectangle is dragged. It tracks the
' rectangle, projects it into the layer's spatial reference, builds symbols from settings and
' passes the work to the shared GenFunRunner.
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.System
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Editor
Imports Support

Namespace EvdaTo
''' <summary>
''' The three GUIDs here are repeated in the constants below and must stay identical, or COM
''' registration and the ProgId will point at different identities.
''' </summary>
<ComClass("3c16f6a2-53d2-4df1-9104-b02f7dff668f", "f71cdb14-098b-4335-a80f-0ef090b436a0", "d03c7c60-4e0a-4d1c-a863-d61358bcb2e1"), _
ProgId("RenveTia10.ETDrawGaps")> _
Public NotInheritable Class ETDrawGaps
    Inherits BaseTool

    Public Const ClassId As String = "3c16f6a2-53d2-4df1-9104-b02f7dff668f"
    Public Const InterfaceId As String = "f71cdb14-098b-4335-a80f-0ef090b436a0"
    Public Const EventsId As String = "d03c7c60-4e0a-4d1c-a863-d61358bcb2e1"
#Region "Register and Unregister Function"

    ''' <summary>
    ''' Required method for ArcGIS Component Category registration - 
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration - 
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' The category key is built by formatting resource string 1 with the type's GUID, so
    ''' registration and unregistration always produce the same key for the same class.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(sKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(sKey)
    End Sub

#End Region
    'Inner veriables
    Private pEditor As IEditor
    ''' <summary>
    ''' Assigned from the editor in OnCreate; being WithEvents, any editor handlers added later bind
    ''' through this field.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' Set in OnClick to the focus map, which is what connects pActiveViewEvents_AfterDraw to that
    ''' map's redraws.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map

    Private blnEnable As Boolean
    ''' <summary>
    ''' Marker compared against resource strings in the AfterDraw handler to make its refresh happen
    ''' once.
    ''' </summary>
    Private m_First_Draw As String
    Private pActiveView As IActiveView
    Private pDisplayTransformation As IDisplayTransformation
    Private pScreenDisplay As IScreenDisplay

    Private iCurX As Integer 'Current Mouse X Coordinates
    Private iCurY As Integer 'Current Mouse Y Coordinates
    Dim bUsedTopology As Boolean

    Public Sub New()
        MyBase.New()

        MyBase.m_category = ResourceStrings.GetString(71)
        MyBase.m_caption = ResourceStrings.GetString(38209)
        MyBase.m_message = ResourceStrings.GetString(38228)
        MyBase.m_toolTip = ResourceStrings.GetString(38228)
        MyBase.m_name = ResourceStrings.GetString(38418)
        MyBase.m_helpID = 1020
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.draw_gaps2
        ' A cursor that fails to load is ignored, so construction still succeeds and the tool
        ' keeps the default cursor.
        Try
            Dim msCursor As New IO.MemoryStream(ImageResources.Select_Rect_ET)
            m_cursor = New Cursor(msCursor)
        Catch ex As System.Exception
        End Try
    End Sub

    'Override ET Tool base functions
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            'Disable if it is not ArcMap
            If hook Is Nothing Then Exit Sub
            ' Only an ArcMap application host is accepted; any other host leaves the tool
            ' disabled.
            If TypeOf (hook) Is IMxApplication Then
                MapSession.MxApplication = hook
                pEditor = EditorAccess.GetEditor()
                m_pEditorEvents = pEditor
                AddHandler CType(CType(hook, IApplication).Document, IDocumentEvents_Event).NewDocument, AddressOf Check_RenveTia10_Registered
                ' blnEnable is still False at this point unless a license check has already run,
                ' so the tool starts disabled until the NewDocument handler sets it.
                MyBase.m_enabled = blnEnable
            Else
                MyBase.m_enabled = False
            End If
        Catch ex As System.Exception
            MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try
    End Sub
    ''' <summary>
    ''' The framework polls this property, so the tool's state follows blnEnable as the license
    ''' checks change it rather than the value copied into m_enabled.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return blnEnable
        End Get
    End Property
    Private Sub Check_RenveTia10_Registered()
        Try
            blnEnable = GeoHelper.CheckLicense(ResourceStrings.GetString(2053), False, False)
        Catch ex As Exception
            ' On a read failure the tool is disabled. ET_Register_RenveTia10 instead keeps the
            ' previous value.
            blnEnable = False
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546))
        End Try
    End Sub
    Private Sub ET_Register_RenveTia10()
        Try
            blnEnable = GeoHelper.CheckLicense(ResourceStrings.GetString(2053), False, False)
        Catch ex As System.Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629))
        End Try
    End Sub
    Private Sub pActiveViewEvents_AfterDraw(ByVal Display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        'If the AfterDraw is marked as so, then clear the map area so that we can redraw this drawing

        Try
            ' Refreshing triggers another AfterDraw; switching the marker to resource string 101
            ' stops the handler from refreshing again in a loop.
            If m_First_Draw = ResourceStrings.GetString(94) Then
                pActiveView.Refresh()
                m_First_Draw = ResourceStrings.GetString(101)
            End If
        Catch ex As System.Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698))
        End Try
    End Sub
    Public Overrides Sub OnClick()
        Dim pApp As ESRI.ArcGIS.Framework.IApplication
        Dim pMxDoc As IMxDocument
        pApp = MapSession.MxApplication
        pMxDoc = pApp.Document
        ' These cached objects are read by the AfterDraw handler and by OnMouseDown for the screen
        ' display and pixel-size calculation.
        pActiveView = pMxDoc.FocusMap
        pDisplayTransformation = pActiveView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = pMxDoc.FocusMap
        pScreenDisplay = pActiveView.ScreenDisplay
    End Sub
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub
    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim etTag As Long
        Dim bRet As Boolean
        Dim P_V_Return As Integer
        Dim pActiveView As IActiveView
        Dim pEditLayers As IEditLayers
        Dim pEditor As IEditor
        Dim pGeom As IEnvelope
        Dim pFeatClass As IFeatureClass
        Dim pFLayer As IFeatureLayer
        Dim pGeoDataSet As IGeoDataset
        Dim pSpatialRef As ISpatialReference
        Dim pMouseCursor As IMouseCursor
        Dim pMxDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pInvalidArea As IInvalidArea
        Dim pRubBand As IRubberBand = New RubberEnvelopeClass
        Dim ipApplication As IApplication

        Try
            ' The runner is created lazily on the first drag and then kept in MapSession, shared
            ' by later calls.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If
            pEditor = EditorAccess.GetEditor()
            pRubBand = New RubberEnvelopeClass
            ' Tracking blocks until the user finishes the rectangle on the screen display cached
            ' by OnClick; with no envelope returned the tool stops.
            pGeom = pRubBand.TrackNew(pScreenDisplay, Nothing)
            ' etTag records how far the method got and is appended to the error message in the
            ' Catch block, so a reported value such as 2 means the feature class was reached.
            etTag = 11
            If pGeom Is Nothing Then Exit Sub

            'Collect information from the ArcMap Application hook (i.e. the pointers to various interfaces)
            ipApplication = MapSession.MxApplication
            pMxDoc = ipApplication.Document

            pMap = pMxDoc.FocusMap

            'Get editable pFeatureLayer
            'Set output feature class to be the editable layer
            pEditLayers = Me.pEditor
            pFLayer = pEditLayers.CurrentLayer
            pFeatClass = pFLayer.FeatureClass
            etTag = 2
            pGeoDataSet = pFeatClass
            pSpatialRef = pGeoDataSet.SpatialReference

            'We need to force the geometry to be in the output spatial reference.
            pGeom.SpatialReference = pMap.SpatialReference
            pGeom.Project(pSpatialRef)

            'If there is overlaping, then prompt the message.
            P_V_Return = GeoHelper.ETBooleanReturn(pGeom, pFeatClass, pSpatialRef, ResourceStrings.GetString(266))
            ' Any positive result stops the tool before symbols are built; zero or a negative
            ' value lets the drawing continue.
            If P_V_Return > 0 Then
                Exit Sub
            End If

            'Now Analysis Each Gap
            etTag = 31
            Dim iOutline As Double = SettingsAccessor.Settings.GapOutlineWidth
            etTag = 313

            ' With a reference scale set, the outline width is raised to just above one pixel's
            ' width in map units. Example: visible bounds 1000 units wide over a 500-pixel device
            ' frame give pixelUnit 2, so a configured width of 1 becomes 2.2, while a width of 3
            ' is kept.
            If pMxDoc.FocusMap.ReferenceScale > 0 Then
                Dim iMapMinX As Double
                Dim rctDev As tagRECT
                rctDev = pDisplayTransformation.DeviceFrame
                Dim pixelExtent As Long = rctDev.right - rctDev.left
                Dim ipEnvp As IEnvelope = pDisplayTransformation.VisibleBounds
                iMapMinX = ipEnvp.Width
                Dim pixelUnit As Double = iMapMinX / pixelExtent
                If iOutline < pixelUnit Then
                    iOutline = pixelUnit * 1.1
                End If
            End If

            'Declare all variables regarding to symbols
            Dim sfs As ISimpleFillSymbol
            etTag = 314
            Dim lineSymbolColor As IRgbColor = New RgbColorClass
            etTag = 315
            lineSymbolColor.Red = SettingsAccessor.Settings.GapOutColor.R
            lineSymbolColor.Green = SettingsAccessor.Settings.GapOutColor.G
            lineSymbolColor.Blue = SettingsAccessor.Settings.GapOutColor.B
            Dim sls As ISimpleLineSymbol
            sls = New SimpleLineSymbolClass
            sls.Color = lineSymbolColor

            sls.Width = iOutline
            etTag = 316
            Dim fillSymbolColor As IRgbColor = New RgbColorClass
            fillSymbolColor.Red = SettingsAccessor.Settings.GapFillColor.R
            fillSymbolColor.Green = SettingsAccessor.Settings.GapFillColor.G
            fillSymbolColor.Blue = SettingsAccessor.Settings.GapFillColor.B
            ' The fill uses the gap fill colour and the outline built above, so both settings
            ' colours and the adjusted width reach the runner through this one symbol.
            sfs = New SimpleFillSymbolClass
            sfs.Color = fillSymbolColor
            sfs.Outline = sls
            Dim m_Topology As Boolean = MapHelpers.ETTopoReturn()
            ' The choice for the branch below is held in this local, not in the class field of the
            ' same name.
            Dim bUsedTopology As Boolean
            If m_Topology Then
                bUsedTopology = SettingsAccessor.Settings.Map_Topology
            Else
                bUsedTopology = False
            End If

            etTag = 317
            pInvalidArea = New InvalidArea
            pInvalidArea.Display = pEditor.Display
            pMouseCursor = New MouseCursor
            ' The cursor change covers the possibly long drawing calls that follow.
            pMouseCursor.SetCursor(2)
            ' Three paths exist: topology available and enabled in settings tries the overlap
            ' drawing first with a tolerance of 1e-50 and falls back to gap drawing when it
            ' returns False; otherwise gap drawing runs directly.
            If m_Topology = True Then
                If bUsedTopology Then
                    bRet = MapSession.GenFunRunner.ET_DrawOverlaps_Topo(pFLayer, pGeom, CDbl(1 / (10 ^ 50)), ResourceStrings.GetString(38183), sfs, MapSession.MxApplication)
                    If bRet = False Then bRet = MapSession.GenFunRunner.ET_DrawGaps(pFLayer, pGeom, pInvalidArea, sfs, False, ResourceStrings.GetString(38192), MapSession.MxApplication)
                Else
                    bRet = MapSession.GenFunRunner.ET_DrawGaps(pFLayer, pGeom, pInvalidArea, sfs, False, ResourceStrings.GetString(38192), MapSession.MxApplication)
                End If
            Else
                bRet = MapSession.GenFunRunner.ET_DrawGaps(pFLayer, pGeom, pInvalidArea, sfs, False, ResourceStrings.GetString(38192), MapSession.MxApplication)
            End If
        Catch ex As System.Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(33666) & etTag)
        Finally
            ' The document and map are passed to ETReleaseObject and the other references dropped
            ' whether the method ended normally, returned early or failed.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            pEditor = Nothing
            pActiveView = Nothing
            pGeom = Nothing
            pRubBand = Nothing
            pEditLayers = Nothing
            pFLayer = Nothing
            pFeatClass = Nothing
            pSpatialRef = Nothing
            pInvalidArea = Nothing
            pMouseCursor = Nothing
            pGeoDataSet = Nothing
        End Try
    End Sub
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            ' Only the last pointer position is recorded here; no drawing happens during movement.
            iCurX = X
            iCurY = Y
        Catch ex As System.Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4808))
        End Try
    End Sub
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub
End Class
End Namespace
