' A toggle command that, during an edit session, overlays node markers for the editor's current
' polyline layer on the focus map after each geography draw. OnCreate stores the editor and hooks
' the editor's StartEditing event and the document's NewDocument event. Both handlers recheck an
' extension, and Enabled and Checked read the result. A click flips m_bDrawNodes, binds the focus
' map's AfterDraw event through a WithEvents field and refreshes the view so that
' DrawNodesOnDisplay runs. That handler builds three marker symbols from the settings, asks the
' shared runner for the node points and draws each one with the symbol its point ID selects.
Imports System.Runtime.InteropServices
Imports Support

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Editor

Namespace EvdaTo
<ComClass(ETDrawNodes.ClassId, ETDrawNodes.InterfaceId, ETDrawNodes.EventsId), _
     ProgId("RenveTia10.ETDrawNodes")> _
Public NotInheritable Class ETDrawNodes
    Inherits BaseCommand

    Public Const ClassId As String = "74370697-53b9-4886-9cd4-95ab11d38183"
    Public Const InterfaceId As String = "bad2590e-774f-417a-af98-0b530755b097"
    Public Const EventsId As String = "5739f426-2df6-4f2d-9806-dc0d68df1e59"

    ''' <summary>
    ''' Each constructed instance is listed here through a weak reference, so the list does not keep
    ''' it alive. Access is serialized by locking the list itself, because instances may be created
    ''' on any thread.
    ''' </summary>
    Private Shared s_instances As New Generic.List(Of WeakReference)

    Public Sub New()
        SyncLock s_instances

            s_instances.Add(New WeakReference(Me))

        End SyncLock

        ' Category, caption, message, tooltip and name all come from the resource table by ID, and
        ' the message and tooltip share one entry.
        MyBase.m_category = ResourceStrings.GetString(71)
        MyBase.m_caption = ResourceStrings.GetString(13318)
        MyBase.m_message = ResourceStrings.GetString(13339)
        MyBase.m_toolTip = ResourceStrings.GetString(13339)
        MyBase.m_name = ResourceStrings.GetString(13436)

        MyBase.m_helpID = 1027
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.nodes1
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Overloads Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Overloads Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' Builds the category key by formatting resource string 1 with the class GUID and registers it
    ''' through MxCommands. Unregistration builds the same key, so both must keep using the same
    ''' format string.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal o As Type)

        Dim _R As String = String.Format(ResourceStrings.GetString(1), o.GUID)
        MxCommands.Register(_R)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal o As Type)

        Dim _R As String = String.Format(ResourceStrings.GetString(1), o.GUID)
        MxCommands.Unregister(_R)

    End Sub

    Private m_pEditor As IEditor

    ''' <summary>
    ''' Assigning an editor to this WithEvents field wires CheckAvailability to its OnStartEditing
    ''' event.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor

    ''' <summary>
    ''' Assigning a map to this WithEvents field binds DrawNodesOnDisplay to that map's AfterDraw
    ''' event, and reassigning it moves the binding to the new map.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map

    ''' <summary>
    ''' Set only by the extension check, and left at False on any failure. Enabled returns it and
    ''' Checked depends on it.
    ''' </summary>
    Private m_bAvailable As Boolean
    ''' <summary>
    ''' User toggle for drawing. OnClick flips it, and DrawNodesOnDisplay clears it when the editor
    ''' has no current layer.
    ''' </summary>
    Private m_bDrawNodes As Boolean

#Region "Overridden Class Methods"

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            ' With a null hook nothing is wired, so m_pEditor stays Nothing and any later draw
            ' callback would fail on it.
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then

                    ' Get the IMxApplication interface.
                    MapSession.MxApplication = hook

                    ' The editor is fetched once here, and DrawNodesOnDisplay relies on it for the
                    ' edit state and the current layer.
                    m_pEditor = EditorAccess.GetEditor()

                    m_pEditorEvents = m_pEditor
                    ' A new document brings a new focus map, so RefreshDrawState rebinds the draw
                    ' handler to it.
                    AddHandler CType(CType(hook, IApplication).Document, IDocumentEvents_Event).NewDocument, AddressOf RefreshDrawState
                    ' This runs before any extension check has happened in this instance, so
                    ' m_bAvailable still holds its default here.
                    m_enabled = m_bAvailable

                Else
                    m_enabled = False
                End If


            End If

        Catch ex As Exception

            MsgBox(Err.Description, vbOKOnly, ResourceStrings.GetString(71))

        End Try
    End Sub


    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bAvailable
        End Get
    End Property

    ''' <summary>
    ''' Shows the button as pressed only when the extension is available and drawing is switched on.
    ''' </summary>
    Public Overrides ReadOnly Property Checked() As Boolean
        Get
            If m_bAvailable Then
                Return m_bDrawNodes
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Runs when a new document opens. It rechecks the extension and, if drawing was on, binds
    ''' AfterDraw to the new document's focus map and refreshes so markers reappear without a click.
    ''' </summary>
    Private Sub RefreshDrawState()
        Dim pMxDocument As IMxDocument
        pMxDocument = Nothing

        Dim pActiveView As IActiveView
        pActiveView = Nothing

        Try

            m_bAvailable = GeoHelper.CheckExtension(ResourceStrings.GetString(3078))

            If m_bDrawNodes Then

                Dim pApp As IApplication
                pApp = MapSession.MxApplication
                pMxDocument = pApp.Document
                pActiveView = pMxDocument.FocusMap

                m_pActiveViewEvents = pMxDocument.FocusMap
                pActiveView.Refresh()
                pActiveView = Nothing
                pMxDocument = Nothing

            End If
        Catch

            ' Any failure, including a failed extension check, marks the command unavailable
            ' before the error is reported.
            m_bAvailable = False
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & _
                   ResourceStrings.GetString(357) & Err.Source() & ResourceStrings.GetString(4546), MsgBoxStyle.OkOnly, Nothing)

        Finally
            'release all
            MapHelpers.ETReleaseObject(pMxDocument)
            MapHelpers.ETReleaseObject(pActiveView)
        End Try

    End Sub
    ''' <summary>
    ''' Re-evaluates availability each time an edit session starts, since the draw handler only
    ''' works while editing.
    ''' </summary>
    Private Sub CheckAvailability() Handles m_pEditorEvents.OnStartEditing
        Try

            m_bAvailable = GeoHelper.CheckExtension(ResourceStrings.GetString(3078))

        Catch
            Dim iRes As MsgBoxResult
            iRes = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & _
                       ResourceStrings.GetString(357) & Err.Source() & ResourceStrings.GetString(4629), MsgBoxStyle.OkOnly, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Flips the toggle and redraws the view. AfterDraw is bound only when turning drawing on. When
    ''' it is turned off, the binding stays, but the handler returns early because m_bDrawNodes is
    ''' False, so the refresh clears the markers.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pMxDocument As IMxDocument
        pMxDocument = Nothing

        Dim pActiveView As IActiveView
        pActiveView = Nothing

        Try


            m_bDrawNodes = Not m_bDrawNodes


            Dim pApp As IApplication
            pApp = MapSession.MxApplication
            pMxDocument = pApp.Document
            pActiveView = pMxDocument.FocusMap
            If m_bDrawNodes Then
                m_pActiveViewEvents = pMxDocument.FocusMap
            End If


            pActiveView.Refresh()

        Catch


        Finally

            MapHelpers.ETReleaseObject(pMxDocument)
            MapHelpers.ETReleaseObject(pActiveView)

        End Try

    End Sub


    ''' <summary>
    ''' Draws the editor's current line layer's nodes when the draw phase is
    ''' esriViewGeography, drawing is switched on and an edit session is active; any other call
    ''' draws nothing.
    ''' </summary>
    Private Sub DrawNodesOnDisplay(ByVal pDisplay As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Dim pErrLine As Long
        Dim pDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pView As IActiveView
        Dim pDispTrans As IDisplayTransformation
        Dim pNodeWork2, pNodePsu, pNodeDang As ISimpleMarkerSymbol
        Dim pNodeColorRed As IRgbColor
        Dim pNodeColorBlue As IRgbColor
        Dim pNodeColorPsu As IRgbColor
        Dim pEdLayer As IEditLayers
        Dim pFLayer As IFeatureLayer
        Dim pExt As IEnvelope
        Dim pPoint As IPoint
        Dim pPoints As IPointCollection
        Dim pGeoDataset As IGeoDataset
        Dim pSpRef As ISpatialReference

        Try
            ' The shared runner is created lazily on the first draw callback, even if this call
            ' then draws nothing.
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass

            ' Requires m_pEditor to have been set in OnCreate, and does nothing outside an edit
            ' session.
            If m_pEditor.EditState <> esriEditState.esriStateEditing Then Return

            ' AfterDraw fires once per draw phase, so limiting the work to the geography phase
            ' draws the markers once per refresh.
            If phase = esriViewDrawPhase.esriViewGeography And m_bDrawNodes = True Then

                Dim pApp As IApplication
                pApp = MapSession.MxApplication
                pDoc = pApp.Document
                pView = pDoc.FocusMap

                pDispTrans = pDisplay.DisplayTransformation

                pNodeWork2 = New SimpleMarkerSymbol
                pNodeDang = New SimpleMarkerSymbol
                pNodePsu = New SimpleMarkerSymbol

                Dim sIni As String
                sIni = SettingsAccessor.Settings.NodeMarker
                ' The NodeMarker setting is compared with four resource strings to choose one
                ' style for all three symbols. If nothing matches, the symbols keep their default
                ' style.
                If sIni = ResourceStrings.GetString(13204) Then
                    pNodePsu.Style = esriSimpleMarkerStyle.esriSMSSquare
                    pNodeWork2.Style = esriSimpleMarkerStyle.esriSMSSquare
                    pNodeDang.Style = esriSimpleMarkerStyle.esriSMSSquare
                ElseIf sIni = ResourceStrings.GetString(13217) Then
                    pNodePsu.Style = esriSimpleMarkerStyle.esriSMSCircle
                    pNodeWork2.Style = esriSimpleMarkerStyle.esriSMSCircle
                    pNodeDang.Style = esriSimpleMarkerStyle.esriSMSCircle
                ElseIf sIni = ResourceStrings.GetString(13230) Then
                    pNodePsu.Style = esriSimpleMarkerStyle.esriSMSDiamond
                    pNodeWork2.Style = esriSimpleMarkerStyle.esriSMSDiamond
                    pNodeDang.Style = esriSimpleMarkerStyle.esriSMSDiamond
                ElseIf sIni = ResourceStrings.GetString(13245) Then
                    pNodePsu.Style = esriSimpleMarkerStyle.esriSMSCross
                    pNodeWork2.Style = esriSimpleMarkerStyle.esriSMSCross
                    pNodeDang.Style = esriSimpleMarkerStyle.esriSMSCross

                End If

                Dim dSize As Double = SettingsAccessor.Settings.NodeSize
                ' With a reference scale the marker size is tied to map units, so it is raised to
                ' at least one pixel's width. For example, a device frame 800 pixels wide showing
                ' 4000 map units gives a ratio of 5; a NodeSize of 3 is below that, so the size
                ' becomes 5.5.
                If pDoc.FocusMap.ReferenceScale > 0 Then
                    Dim pRect As tagRECT = pDispTrans.DeviceFrame
                    Dim lWidth As Long = pRect.right - pRect.left
                    pExt = pDispTrans.VisibleBounds
                    Dim dWidth As Double = pExt.Width
                    Dim dRatio As Double = dWidth / lWidth
                    If dSize < dRatio Then
                        dSize = dRatio * 1.1
                    End If
                End If

                pNodeWork2.Size = dSize
                pNodeWork2.Angle = 0
                pNodeDang.Size = dSize
                pNodeDang.Angle = 0
                pNodePsu.Size = dSize
                pNodePsu.Angle = 0

                pNodeColorRed = New RgbColor
                With pNodeColorRed
                    .Red = SettingsAccessor.Settings.DangleColor.R
                    .Green = SettingsAccessor.Settings.DangleColor.G
                    .Blue = SettingsAccessor.Settings.DangleColor.B
                End With
                pNodeDang.Color = pNodeColorRed


                pNodeColorBlue = New RgbColor
                With pNodeColorBlue
                    .Red = SettingsAccessor.Settings.RegularColor.R
                    .Green = SettingsAccessor.Settings.RegularColor.G
                    .Blue = SettingsAccessor.Settings.RegularColor.B
                End With
                pNodeWork2.Color = pNodeColorBlue


                pNodeColorPsu = New RgbColor
                With pNodeColorPsu
                    .Red = SettingsAccessor.Settings.PseudoColor.R
                    .Green = SettingsAccessor.Settings.PseudoColor.G
                    .Blue = SettingsAccessor.Settings.PseudoColor.B
                End With
                pNodePsu.Color = pNodeColorPsu

                ' The editor object is queried for IEditLayers to reach the layer currently
                ' targeted for editing.
                pEdLayer = m_pEditor
                pFLayer = pEdLayer.CurrentLayer

                ' Without a current layer, drawing is switched off so that later redraws skip this
                ' work and Checked reports False.
                If pFLayer Is Nothing Then
                    m_bDrawNodes = False
                    Return
                End If

                pGeoDataset = pFLayer
                pSpRef = pGeoDataset.SpatialReference

                pMap = pDoc.FocusMap

                Dim bDrawDangles As Boolean
                Dim bDrawPsu As Boolean
                Dim bDrawWork2 As Boolean


                bDrawDangles = SettingsAccessor.Settings.bDrawDangles

                bDrawWork2 = SettingsAccessor.Settings.bDrawRegular

                bDrawPsu = SettingsAccessor.Settings.bDrawPseudo

                Dim sCase As String
                ' Maps the three draw flags onto one of seven case strings passed to the runner.
                ' The all-true combination and the all-false combination both fall on resource 64.
                If bDrawDangles = True And bDrawWork2 = True And bDrawPsu = True Then
                    sCase = ResourceStrings.GetString(64)
                ElseIf bDrawDangles = True And bDrawWork2 = False And bDrawPsu = False Then
                    sCase = ResourceStrings.GetString(13256)
                ElseIf bDrawDangles = False And bDrawPsu = True And bDrawWork2 = False Then
                    sCase = ResourceStrings.GetString(13269)
                ElseIf bDrawDangles = False And bDrawPsu = False And bDrawWork2 = True Then
                    sCase = ResourceStrings.GetString(13282)
                ElseIf bDrawDangles = True And bDrawPsu = True And bDrawWork2 = False Then
                    sCase = ResourceStrings.GetString(13297)
                ElseIf bDrawDangles = True And bDrawPsu = False And bDrawWork2 = True Then
                    sCase = ResourceStrings.GetString(13304)
                ElseIf bDrawDangles = False And bDrawPsu = True And bDrawWork2 = True Then
                    sCase = ResourceStrings.GetString(13311)
                Else
                    sCase = ResourceStrings.GetString(64)
                End If

                ' A hidden layer draws nothing. This check comes after the symbols and the case
                ' string have been built.
                If pFLayer.Visible <> True Then
                    Exit Sub
                End If


                ' Only polyline feature classes are analysed, and any other geometry type draws
                ' nothing.
                If pFLayer.FeatureClass.ShapeType() = esriGeometryType.esriGeometryPolyline Then

                    Dim bConvert As Boolean = SettingsAccessor.Settings.bTrueCoords
                    Dim iMAXnodes As Integer = SettingsAccessor.Settings.MaxNodes
                    Dim i As Integer

                    ' The runner returns the node points to draw, limited by the MaxNodes setting
                    ' and given true coordinates when bTrueCoords is set. A Nothing result ends
                    ' the callback.
                    pPoints = MapSession.GenFunRunner.ET_AnalyseNodes(pView, pFLayer, pSpRef, _
                            ResourceStrings.GetString(12691), sCase, _
                            bConvert, iMAXnodes, m_bDrawNodes)

                    If pPoints Is Nothing Then Exit Sub
                    For i = 0 To pPoints.PointCount - 1
                        pPoint = pPoints.Point(i)

                        'NEED TO SET THE SPAT REF 
                        If pPoint.IsEmpty = False Then
                            ' The returned points carry no spatial reference, so the layer's
                            ' reference is assigned before projecting them into the map's.
                            ' Projection can leave a point empty, which is why it is tested again
                            ' afterwards.
                            pPoint.SpatialReference = pSpRef
                            pPoint.Project(pMap.SpatialReference)

                            If pPoint.IsEmpty = False Then

                                ' The point ID chooses the symbol. ID 0 takes the dangle colour,
                                ' ID 1 the pseudo colour and any ID above 1 the regular colour.
                                If pPoint.ID = 0 Then

                                    pDisplay.SetSymbol(pNodeDang)
                                ElseIf pPoint.ID = 1 Then

                                    pDisplay.SetSymbol(pNodePsu)

                                ElseIf pPoint.ID > 1 Then

                                    pDisplay.SetSymbol(pNodeWork2)

                                End If

                                pDisplay.DrawPoint(pPoint)

                            End If

                        End If
                    Next
                End If
            End If


        Catch

            ' Builds the error message from resource fragments interleaved with the error number,
            ' description, pErrLine and source, then joins them with no separator.
            Dim _R As String() = {ResourceStrings.GetString(339), Err.Number, ResourceStrings.GetString(352), Err.Description, ResourceStrings.GetString(12706) _
            , pErrLine, ResourceStrings.GetString(12713), Err.Source(), ResourceStrings.GetString(12722)}
            Dim iRes As MsgBoxResult
            iRes = MsgBox(Join(_R, Nothing), MsgBoxStyle.OkOnly, Nothing)

        Finally

            ' The document and map references are handed to MapHelpers.ETReleaseObject whether or
            ' not drawing succeeded. The other locals are only cleared.
            MapHelpers.ETReleaseObject(pDoc)
            MapHelpers.ETReleaseObject(pMap)

            pNodeWork2 = Nothing
            pNodeDang = Nothing
            pNodePsu = Nothing

            pView = Nothing

            pFLayer = Nothing
            pEdLayer = Nothing
            pNodeColorRed = Nothing
            pNodeColorBlue = Nothing
            pNodeColorPsu = Nothing
            pDispTrans = Nothing
            pExt = Nothing
            pPoint = Nothing
            pPoints = Nothing
            pGeoDataset = Nothing
            pSpRef = Nothing

        End Try

    End Sub


#End Region


End Class
End Namespace
