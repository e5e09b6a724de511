' ArcMap tool that selects the features of one layer that a line dragged on the map intersects.
' The target layer comes from the Selection_Layer setting: the ResFTMerge value means the editor's
' current layer, and any other value is looked up by name. OnMouseMove keeps the last pointer
' position so that OnKeyUp can place the layer prompt near it. Pressing S sets the layer through
' that prompt, and pressing D resets it to ResFTMerge. OnMouseDown resolves the layer, tracks the
' line, runs an intersect query and refreshes the selection drawing. OnCreate must run first so
' that MapSession and the editor are set.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ADF
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Support

Namespace EvdaTo
<ComClass(ETSelectByPolyline.ClassId, ETSelectByPolyline.InterfaceId, ETSelectByPolyline.EventsId), _
 ProgId("RenveTia10.ETSelectByPolyline")> _
Public NotInheritable Class ETSelectByPolyline
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

    Public Const ClassId As String = "4643be63-4f98-4fd5-883b-ad825c6bb294"
    Public Const InterfaceId As String = "d2a77b4e-3300-41e9-8bf4-47c07b5a51c4"
    Public Const EventsId As String = "b6b3dd56-40f2-4c98-9079-bc8ca8b14022"

    Private m_pEditor As IEditor
    Private WithEvents m_pEditorEvents As Editor
    Private m_enabledE As Boolean
    Private m_x As Integer, m_y As Integer

    Public Sub New()
        MyBase.New()

        ''''''''''''''''''''''''''''''''''
        'Base class properties
        ''''''''''''''''''''''''''''''''''
        'Localizable text information
        Me.m_category = ResRenveTiaTitle 'localizable text
        Me.m_caption = ResMenuSelectByPolyline  'localizable text
        Me.m_message = ResMenuSelectByPolyline 'localizable text
        Me.m_toolTip = ResToolTipSelectByPolyline 'localizable text
        Me.m_name = ResNameSelectByPolyline  'unique id, non-localizable (e.g. "MyCategory_ArcMapTool")

        'Workflow information
        Me.m_helpID = 1026
        Me.m_helpFile = MapSession.HelpFilePath

        Me.m_bitmap = ImageResources.select_by_line

        Try

            ' If the cursor bytes cannot be loaded, the exception is swallowed and the tool keeps
            ' the default cursor.
            Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream(ImageResources.Select_Rect_ET)
            Me.m_cursor = New System.Windows.Forms.Cursor(ms)

        Catch ex As Exception

        End Try

    End Sub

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

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            ''''''''''''''''''''''''''''''''''
            'Hook helper
            ''''''''''''''''''''''''''''''''''
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    'the application object is stored in a shared variable
                    'so that all command and tool instances use the same one
                    MapSession.MxApplication = hook
                    m_pEditor = EditorAccess.GetEditor
                    ' Assigning the editor to the WithEvents field subscribes this tool to the
                    ' editor's events.
                    m_pEditorEvents = m_pEditor

                    ' m_enabled takes whatever m_enabledE holds; the Enabled property below
                    ' returns True regardless, so this value does not gate the tool.
                    m_enabled = m_enabledE

                Else
                    m_enabled = False

                End If
            End If


        Catch ex As Exception
            MsgBox(Err.Description, , ResRenveTiaTitle)
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean

        Get
            ''''''''''''''''''''''''''''''''''
            'Enable/Disable control
            ''''''''''''''''''''''''''''''''''
            Enabled = True
        End Get


    End Property


    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim dblError As MsgBoxResult
        Dim pEnv As IEnvelope = Nothing
        Dim pPoint As IPoint = Nothing
        Dim pScreenDisplay As IScreenDisplay = Nothing
        Dim pFrm As PromptDialog
        Dim sName As String
        Try

            ' Keys.S opens the prompt pre-filled with the current layer name. A non-empty answer
            ' such as Parcels becomes the setting, and an empty answer falls back to ResFTMerge,
            ' meaning the editor's current layer.
            If keyCode = Keys.S Then

                Dim p_Value As String
                p_Value = SettingsAccessor.Settings.Selection_Layer
                pFrm = New PromptDialog
                pScreenDisplay = MapSession.MxApplication.Display
                ' m_x and m_y are the last screen position stored by OnMouseMove, converted to map
                ' units to anchor the dialog.
                pPoint = pScreenDisplay.DisplayTransformation.ToMapPoint(m_x, m_y)

                pEnv = pPoint.Envelope
                ' With asRatio True the envelope is scaled by 1.1 about its centre; scaling a
                ' zero-size point envelope leaves it zero-size.
                pEnv.Expand(1.1, 1.1, True)

                sName = pFrm.getModalResult("", ResETSelectByPolylineMessages.SetSelectionLayer, p_Value, pEnv, ResTabPageyellowInt, True, True)

                If Len(sName) > 0 Then
                    SettingsAccessor.Settings.Selection_Layer = sName

                Else
                    SettingsAccessor.Settings.Selection_Layer = ResFTMerge

                End If
            ElseIf keyCode = Keys.D Then
                SettingsAccessor.Settings.Selection_Layer = ResFTMerge
            End If
            ' Save runs after every key release, including keys other than S and D, and then
            ' writes back the unchanged setting.
            SettingsAccessor.Settings.Save()


        Catch ex As Exception

            dblError = MsgBox(Err.Description & ResProcessTermination, MsgBoxStyle.OkOnly)

        Finally
            pScreenDisplay = Nothing
            pPoint = Nothing
            pEnv = Nothing


        End Try
    End Sub


    Public Overrides Sub OnClick()

    End Sub

    ''' <summary>
    ''' Returning True tells ArcMap that the tool handled the right-click, so no context menu is
    ''' shown.
    ''' </summary>
    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Each click resolves the target layer again from the setting, so a change made with S or D
    ''' applies on the next click.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pMxDoc As IMxDocument = Nothing
        Dim pActView As IActiveView = Nothing
        Dim pEdView As IEditor
        Dim pEdLayer As IEditLayers
        Dim pFeatLayer As IFeatureLayer
        Dim pCurrentLayer As IFeatureLayer
        Dim pFeatClass As IFeatureClass
        Dim pGeoDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pSelection As ISelectionSet
        Dim pSelEvents As ISelectionEvents
        Dim uid As New ESRI.ArcGIS.esriSystem.UID
        Dim pFeatSel As IFeatureSelection
        Dim pMap As IMap = Nothing
        Dim pSH As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim nTemp As Integer
        Dim pSpatialFilter As ISpatialFilter
        Dim pPolyline As IPolyline
        Dim pRubberEnv As IRubberBand
        Dim pEnvelope As IEnvelope
        Dim SLayer As String

        Dim pApp As IApplication
        Dim pObject As Object

        Try

            pEdView = EditorAccess.GetEditor
            pApp = _
    CType(MapSession.MxApplication, _
    ESRI.ArcGIS.Framework.IApplication)
            pMxDoc = CType(pApp.Document, IMxDocument)
            pMap = pMxDoc.FocusMap
            pActView = pMap
            pEdLayer = pEdView
            pCurrentLayer = pEdLayer.CurrentLayer
            SLayer = SettingsAccessor.Settings.Selection_Layer
            ' ResFTMerge names no layer, so the selection needs an active edit session and targets
            ' the editor's current layer.
            If SLayer = ResFTMerge Then
                If pEdView.EditState = esriEditState.esriStateEditing Then
                    pFeatLayer = pCurrentLayer
                Else

                    Dim iret As MsgBoxResult
                    iret = MsgBox(ResMustBeInEditMode1, , Nothing)
                    Exit Sub
                End If
            Else

                ' A stale name that matches no layer is reset to ResFTMerge and saved, so later
                ' clicks skip the lookup; this click then uses the editor's current layer if there
                ' is one.
                pFeatLayer = GeoHelper.ETGetLayerByName(SLayer)
                If pFeatLayer Is Nothing Then
                    SettingsAccessor.Settings.Selection_Layer = ResFTMerge
                    SettingsAccessor.Settings.Save()
                    If pCurrentLayer Is Nothing Then
                        Dim iret As MsgBoxResult
                        iret = MsgBox(ResMustBeInEditMode1, , Nothing)
                        Exit Sub
                    End If
                    pFeatLayer = pCurrentLayer

                End If

            End If

            ' A hidden target layer ends the click before any line is tracked.
            If pFeatLayer.Visible <> True Then
                MsgBox(ResSelectionLayerNotVisible, , Nothing)
                Exit Sub
            End If
            ' The layer's spatial reference is read through its feature class and is the target
            ' for projecting the tracked line.
            pFeatClass = pFeatLayer.FeatureClass
            pGeoDS = pFeatClass
            pSH = pGeoDS.SpatialReference
            pRubberEnv = New ESRI.ArcGIS.Display.RubberLine
            ' TrackNew blocks while the user draws the rubber line. It may return Nothing, and in
            ' that case the click ends without changing the selection.
            pPolyline = pRubberEnv.TrackNew(pActView.ScreenDisplay, Nothing)
            If pPolyline Is Nothing Then
                Exit Sub
            End If
            ' Shift is a bit mask (1 Shift, 2 Ctrl, 4 Alt), so only Shift alone gives 1 and adds
            ' to the selection; Shift plus Ctrl gives 3 and starts a new selection.
            If Shift = 1 Then
                nTemp = 1
            Else
                nTemp = 0
            End If
            ' The tracked line is in map coordinates, and its envelope is taken before Project so
            ' that the later geography refresh uses map units. The line is then projected to the
            ' layer's spatial reference to match the shape field.
            pPolyline.SpatialReference = pMap.SpatialReference
            pEnvelope = pPolyline.Envelope
            pPolyline.Project(pSH)
            pSpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            With pSpatialFilter
                .GeometryField = pFeatClass.ShapeFieldName
                ' Query geometry results come back in the layer's own spatial reference.
                .OutputSpatialReference(.GeometryField) = pSH
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                .Geometry = pPolyline
            End With 'pSpatialFilter

            ' Refreshing the selection phase both before and after SelectFeatures redraws the old
            ' selection and the new one.
            pActView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
            pFeatSel = pFeatLayer
            If nTemp = 1 Then
                pFeatSel.SelectFeatures(pSpatialFilter, esriSelectionResultEnum.esriSelectionResultAdd, False)
            Else
                pFeatSel.SelectFeatures(pSpatialFilter, esriSelectionResultEnum.esriSelectionResultNew, False)
            End If
            pSelEvents = pMap
            ' SelectionChanged raises the map's selection event so that other selection listeners
            ' are notified.
            pSelEvents.SelectionChanged()
            pActView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)

            ' Only the area covered by the drawn line is redrawn in the geography phase.
            pActView.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, pEnvelope)

        Catch ex As Exception
            Dim iret As MsgBoxResult
            iret = MsgBox(ResRenveTiaTitle & ResErrorNumberIs & Err.Number & ResError & Err.Description & ResErrorSourceIS & Err.Source & ResProcessTermination)
        Finally
            ' The document-chain COM references are released through MapHelpers.ETReleaseObject
            ' whether the click succeeded, ended early or failed.
            pObject = pMxDoc
            MapHelpers.ETReleaseObject(pObject)
            pObject = pMap
            MapHelpers.ETReleaseObject(pObject)
            pObject = pActView
            MapHelpers.ETReleaseObject(pObject)
            pEdView = Nothing
            pEdLayer = Nothing
            pFeatLayer = Nothing
            pCurrentLayer = Nothing
            pFeatClass = Nothing
            pSH = Nothing
            pGeoDS = Nothing
            pSelection = Nothing
            pFeatSel = Nothing
            pSpatialFilter = Nothing
            pEnvelope = Nothing

        End Try

    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Try
            ' Stored only for OnKeyUp, which gets no pointer position of its own.
            m_x = X
            m_y = Y

        Catch e As Exception
            Dim iret As MsgBoxResult
            iret = MsgBox(ResRenveTiaTitle & ResErrorNumberIs & Err.Number & ResError & Err.Description & ResErrorSourceIS & Err.Source & ResProcessTermination)

        End Try

    End Sub


    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

End Class
End Namespace
