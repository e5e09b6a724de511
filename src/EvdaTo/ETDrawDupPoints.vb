' A toggle command for ArcMap that, while checked, marks duplicate vertices of the editor's
' current layer on the map after each geography draw. OnCreate captures the application and editor
' and hooks the new-document event, which runs RefreshState; the start-editing event runs
' UpdateEnabled. Both recompute the enabled flag. OnClick flips the checked flag, subscribes to
' the focus map's AfterDraw event and forces a refresh. The AfterDraw handler asks the shared
' GenFunRunner for duplicate points, projects each one into the map's spatial reference and draws
' it with a circle marker coloured from settings. These paths share m_enabled, m_checked, the
' editor reference and the two WithEvents fields.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports co = ESRI.ArcGIS.Catalog
Imports System.Drawing
Imports Support

Namespace EvdaTo
''' <summary>
''' These COM attributes expose the class under the identifiers below so ArcMap can create it as a
''' command. Changing a GUID produces a different COM class.
''' </summary>
<ComClass(ETDrawDupPoints.ClassId, ETDrawDupPoints.InterfaceId, ETDrawDupPoints.EventsId)> _
<ProgId("RenveTia10.ETDrawDupPoints")> _
Public NotInheritable Class ETDrawDupPoints : Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "584f1a51-5b8b-41c0-8b96-92b6b37a80bc"
    Public Const InterfaceId As String = "da42f86c-a18a-45ab-8f4f-a2c622ad9fa8"
    Public Const EventsId As String = "08018bdb-1748-434f-bdcd-a1255693d779"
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

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The category key comes from formatting a resource string with the type's GUID. The same
        ' key goes to MxCommands for both registration and unregistration, so the two stay paired.
        Dim sCLSID As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(sCLSID)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sCLSID As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(sCLSID)
    End Sub

    ''' <summary>
    ''' Weak references record each constructed instance without keeping it alive. The list is
    ''' shared by all instances, hence the lock in the constructor.
    ''' </summary>
    Private Shared s_instances As New List(Of WeakReference)()
#End Region

    Public Sub New()

        SyncLock s_instances
            s_instances.Add(New WeakReference(Me))
        End SyncLock

        ' Caption, message and tooltip all use one resource entry, while category and name use
        ' separate entries.
        MyBase.m_category = ResourceStrings.GetString(71)
        MyBase.m_caption = ResourceStrings.GetString(58000)
        MyBase.m_message = ResourceStrings.GetString(58000)
        MyBase.m_toolTip = ResourceStrings.GetString(58000)
        MyBase.m_name = ResourceStrings.GetString(58043)

        MyBase.m_helpID = 1048
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.draw_dup_points

    End Sub


    ''' <summary>
    ''' OnCreate sets this, and DrawDupVertices later casts it to IEditLayers. If OnCreate never
    ''' receives an ArcMap hook, it stays Nothing.
    ''' </summary>
    Private m_pEditor As IEditor

#Region "Overridden Class Methods"

    ''' <summary>
    ''' Assigning these WithEvents fields attaches the Handles methods below: OnStartEditing goes to
    ''' UpdateEnabled and AfterDraw goes to DrawDupVertices. Reassigning a field detaches the
    ''' previous object.
    ''' </summary>
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    Private WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map

    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            If Not hook Is Nothing Then

                ' Only an ArcMap application hook sets up the session, the editor and the event
                ' wiring. With any other hook the command does nothing, because m_enabled stays
                ' False.
                If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                    MapSession.MxApplication = hook
                    m_pEditor = EditorAccess.GetEditor()
                    m_pEditorEvents = m_pEditor
                    ' RefreshState runs whenever a new document opens. It recomputes availability
                    ' and, if the toggle is on, re-subscribes to the new focus map.
                    AddHandler CType(CType(hook, IApplication).Document, IDocumentEvents_Event).NewDocument, AddressOf RefreshState
                End If
            End If

        Catch ex As Exception
            ' A failure here is only reported, so any fields set before the exception keep their
            ' values.
            Dim z As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(71))
        End Try

    End Sub

    ''' <summary>
    ''' Enabled and Checked return cached flags. RefreshState, UpdateEnabled, OnClick and the draw
    ''' handler update those flags; nothing is computed when the property is queried.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_enabled
        End Get
    End Property

    Public Overrides ReadOnly Property Checked() As Boolean
        Get
            Return m_checked
        End Get
    End Property

    Private m_enabled As Boolean
    Private m_checked As Boolean


    ''' <summary>
    ''' Recomputes availability. When the toggle is checked, it also rebinds AfterDraw to the
    ''' current focus map and refreshes that map so the markers redraw for the new document.
    ''' </summary>
    Private Sub RefreshState()

        Dim pApp As IApplication
        Dim pMxDoc As IMxDocument = Nothing
        Dim pActiveView As IActiveView = Nothing

        Try
            m_enabled = GeoHelper.IsAvailable(ResourceStrings.GetString(1146))

            ' When unchecked, nothing is subscribed here, so a previously hooked map keeps raising
            ' AfterDraw. DrawDupVertices ignores those events while m_checked is False.
            If m_checked = True Then

                pApp = MapSession.MxApplication
                pMxDoc = pApp.Document
                pActiveView = pMxDoc.FocusMap

                m_pActiveViewEvents = pMxDoc.FocusMap

                pActiveView.Refresh()

                pActiveView = Nothing
                pMxDoc = Nothing

            End If
        Catch ex As Exception
            ' A failure disables the command before the message is shown.
            m_enabled = False
            Dim x As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546))
        Finally
            ' On success both references were already set to Nothing, so these calls only have
            ' objects to release when an exception occurred.
            ComHelpersRelease(pMxDoc)
            ComHelpersRelease(pActiveView)
        End Try

    End Sub

    Private Shared Sub ComHelpersRelease(ByVal obj As Object)
        MapHelpers.ETReleaseObject(obj)
    End Sub

    ''' <summary>
    ''' Editing start is the other point where availability can change, so the flag is recomputed
    ''' here. Unlike RefreshState, this method leaves m_enabled unchanged on error.
    ''' </summary>
    Private Sub UpdateEnabled() Handles m_pEditorEvents.OnStartEditing

        Try
            m_enabled = GeoHelper.IsAvailable(ResourceStrings.GetString(1146))

        Catch ex As Exception
            Dim x As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629))
        End Try

    End Sub

    Public Overrides Sub OnClick()

        Dim pApp As IApplication
        Dim pMxDoc As IMxDocument = Nothing
        Dim pActiveView As IActiveView = Nothing

        Try
            ' The toggle flips first, and the Catch below flips it back, so a failure leaves the
            ' checked state as it was.
            m_checked = Not m_checked

            pApp = MapSession.MxApplication
            pMxDoc = pApp.Document
            pActiveView = pMxDoc.FocusMap

            ' The map is subscribed only when turning on. When turning off, the handler stays
            ' attached, but the refresh redraws without markers because m_checked is now False.
            If m_checked = True Then
                m_pActiveViewEvents = pMxDoc.FocusMap
            End If
            pActiveView.Refresh()

        Catch ex As Exception
            m_checked = Not m_checked
            Dim z As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(71))
        Finally
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pActiveView)
        End Try

    End Sub

    ''' <summary>
    ''' Runs after every draw phase of the subscribed map but acts only in the geography phase, and
    ''' only when the command is enabled and checked. The markers are drawn over the rendered
    ''' features.
    ''' </summary>
    Private Sub DrawDupVertices(ByVal display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Dim pMxDoc As IMxDocument = Nothing
        Dim pActiveView As IActiveView = Nothing
        Dim pMap As ESRI.ArcGIS.Carto.IMap = Nothing

        Dim pClass As IFeatureClass
        Dim pDisplayTransformation As IDisplayTransformation
        Dim pLayerToDraw As IFeatureLayer
        Dim pEditLayers As IEditLayers
        Dim pSimpleMarkerSymbol As ISimpleMarkerSymbol
        Dim pRgbColor As IRgbColor
        Dim pDupPoints As IPointCollection
        Dim pDupPoint As IPoint
        Dim pVisibleBounds As IEnvelope
        Dim pGeoDataset As IGeoDataset
        Dim pFromSpatRef As ISpatialReference
        Dim device_rect As tagRECT
        Dim layerWidth As Double
        Dim dblWdith As Double
        Dim dblWindowWidth As Long
        Dim dblSnapToleraceWorld As Double
        Dim iMaxDups As Integer
        Dim lDupID As Long
        Dim dblFuzzy As Double
        Dim strDupWhere As String
        Dim x As Integer
        Dim errorArray() As String
        Dim pApp1 As ESRI.ArcGIS.Framework.IApplication

        Try
            ' The runner is created lazily on the first draw and shared through MapSession.
            ' Because this check comes before the enabled test, the runner is created even when
            ' the command is disabled.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If

            If m_enabled = False Then
                Exit Sub
            End If

            If phase = esriViewDrawPhase.esriViewGeography And m_checked = True Then
                pApp1 = MapSession.MxApplication
                pMxDoc = pApp1.Document
                pActiveView = pMxDoc.FocusMap

                pDisplayTransformation = display.DisplayTransformation

                pSimpleMarkerSymbol = New SimpleMarkerSymbol
                pSimpleMarkerSymbol.Style = esriSimpleMarkerStyle.esriSMSCircle

                ' Marker size starts at 7. With a reference scale set, it is compared with the
                ' width of one pixel in map units. For example, 1400 units across 700 pixels gives
                ' 2, so the size stays 7; 14000 units across 700 pixels gives 20, so the size
                ' becomes 22.
                dblSnapToleraceWorld = 7
                If pMxDoc.FocusMap.ReferenceScale > 0 Then
                    device_rect = pDisplayTransformation.DeviceFrame
                    dblWindowWidth = device_rect.right - device_rect.left
                    pVisibleBounds = pDisplayTransformation.VisibleBounds
                    dblWdith = pVisibleBounds.Width
                    layerWidth = dblWdith / dblWindowWidth
                    If dblSnapToleraceWorld < layerWidth Then
                        dblSnapToleraceWorld = layerWidth * 1.1
                    End If
                End If


                pSimpleMarkerSymbol.Size = dblSnapToleraceWorld
                pSimpleMarkerSymbol.Angle = 0
                pRgbColor = New RgbColor
                pRgbColor.Red = SettingsAccessor.Settings.DupColor.R
                pRgbColor.Green = SettingsAccessor.Settings.DupColor.G
                pRgbColor.Blue = SettingsAccessor.Settings.DupColor.B
                pSimpleMarkerSymbol.Color = pRgbColor

                ' Only the editor's current target layer is searched. If there is none, the toggle
                ' is switched off and this draw ends.
                pEditLayers = m_pEditor
                pLayerToDraw = pEditLayers.CurrentLayer
                If pLayerToDraw Is Nothing Then
                    m_checked = False
                    Exit Sub
                End If
                pClass = pLayerToDraw.FeatureClass
                pGeoDataset = pLayerToDraw
                pFromSpatRef = pGeoDataset.SpatialReference
                pMap = pMxDoc.FocusMap

                pGeoDataset = pLayerToDraw
                pFromSpatRef = pGeoDataset.SpatialReference
                pMap = pMxDoc.FocusMap

                ' The duplicate limit and the tolerance come from user settings. They are passed
                ' straight to the runner along with a where clause taken from resources.
                iMaxDups = SettingsAccessor.Settings.MaxDups
                dblFuzzy = SettingsAccessor.Settings.Fuzzy

                ' Hidden layers are neither searched nor marked.
                If pLayerToDraw.Visible = True Then
                    strDupWhere = ResourceStrings.GetString(12691)
                    ' m_checked is passed to the runner as well. A Nothing result ends the draw
                    ' without an error.
                    pDupPoints = MapSession.GenFunRunner.ET_FindDupPoints(pActiveView, pClass, pFromSpatRef, strDupWhere, iMaxDups, dblFuzzy, m_checked)
                    If pDupPoints Is Nothing Then
                        Exit Sub
                    End If
                    For x = 0 To pDupPoints.PointCount - 1
                        pDupPoint = pDupPoints.Point(x)
                        ' Each point is stamped with the layer's spatial reference, then projected
                        ' into the map's. Points that are empty before or after projection are
                        ' skipped.
                        If Not pDupPoint.IsEmpty Then
                            pDupPoint.SpatialReference = pFromSpatRef
                            pDupPoint.Project(pMap.SpatialReference)
                            If pDupPoint.IsEmpty = False Then
                                display.SetSymbol(pSimpleMarkerSymbol)
                                display.DrawPoint(pDupPoint)
                            End If
                        End If
                    Next x
                End If
            End If

        Catch ex As Exception
            ' The message joins resource text with the error number, description and source in
            ' fixed positions.
            ReDim errorArray(8)
            errorArray(0) = ResourceStrings.GetString(339)
            errorArray(1) = Err.Number
            errorArray(2) = ResourceStrings.GetString(352)
            errorArray(3) = Err.Description
            errorArray(4) = ResourceStrings.GetString(12706)
            errorArray(5) = lDupID
            errorArray(6) = ResourceStrings.GetString(12713)
            errorArray(7) = Err.Source
            errorArray(8) = ResourceStrings.GetString(12722)

            Dim w As MsgBoxResult = MsgBox(String.Concat(errorArray), MsgBoxStyle.OkOnly)

        Finally
            ' Only the document and map go through the release helper; the other references are
            ' just cleared.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            pActiveView = Nothing
            pLayerToDraw = Nothing
            pEditLayers = Nothing
            pDisplayTransformation = Nothing
            pVisibleBounds = Nothing
            pDupPoint = Nothing
            pDupPoints = Nothing
            pGeoDataset = Nothing
            pFromSpatRef = Nothing
        End Try

    End Sub

#End Region

End Class
End Namespace
