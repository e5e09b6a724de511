' A map tool that selects features inside a polygon the user sketches on the display. OnMouseMove
' keeps the last cursor position in x_pos and y_pos, and OnKeyUp uses it for the layer prompt. The
' S key opens a prompt to choose the selection layer, and the D key resets that setting to a
' sentinel resource string. OnMouseDown reads the setting: the sentinel means the editor's current
' layer, and a name that no longer resolves is reset to the sentinel before falling back. The
' sketched polygon is projected into the layer's spatial reference and used as an intersects
' filter, with Shift adding to the selection.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor
Imports System.Runtime.InteropServices
Imports Support

Namespace EvdaTo
<ComClass(ETSelectByPolygon.ClassId, ETSelectByPolygon.InterfaceId, ETSelectByPolygon.EventsId), _
 ProgId("RenveTia10.ETSelectByPolygon")> _
Public NotInheritable Class ETSelectByPolygon
    Inherits BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' These three GUIDs are the COM identity used at registration, so changing them makes existing
    ''' registrations point at a different class.
    ''' </summary>
    Public Const ClassId As String = "32249699-6736-48fd-8f55-367892658f41"
    Public Const InterfaceId As String = "a4234a63-47ba-4d96-98c5-4fa28a374ca3"
    Public Const EventsId As String = "87abeedc-484e-4c9e-963d-1fe1c204e4af"
#End Region

    ''' <summary>
    ''' Set once in OnCreate; OnMouseDown fetches its own editor reference instead of reading this
    ''' field.
    ''' </summary>
    Private m_editor As IEditor
    ''' <summary>
    ''' Declared WithEvents so that assigning the editor in OnCreate hooks this class to editor
    ''' events.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor
    Private m_canEnable As Boolean
    ''' <summary>
    ''' Together with x_pos, the screen pixel position from the last OnMouseMove, read by OnKeyUp.
    ''' </summary>
    Private x_pos As Integer
    Private y_pos As Integer

    Public Sub New()

        MyBase.New()

        Dim RectCursor As System.IO.MemoryStream
        Dim exc As Exception

        m_category = ResourceStrings.atr(71)
        m_caption = ResourceStrings.atr(52685)
        m_message = ResourceStrings.atr(52685)
        m_toolTip = ResourceStrings.atr(52720)
        m_name = ResourceStrings.atr(52829)
        m_helpID = 1026
        m_helpFile = MapSession.HelpFilePath
        m_bitmap = ImageResources.select_by_polygon

        ' The cursor is optional: if the resource stream cannot be turned into a cursor, the tool
        ' keeps the base class default.
        Try
            RectCursor = New System.IO.MemoryStream(ImageResources.Select_Rect_ET)
            Me.m_cursor = New System.Windows.Forms.Cursor(RectCursor)
        Catch exc

        End Try

    End Sub

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), System.Runtime.InteropServices.ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub

    <ComUnregisterFunction(), System.Runtime.InteropServices.ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The registry key comes from a resource format string filled with the class GUID, so
        ' registration and unregistration always target the same key.
        Dim regKey As String = String.Format(ResourceStrings.atr(1), registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(ResourceStrings.atr(1), registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            'Disable if it is not ArcMap

            If hook Is Nothing = False Then
                ' Only an ArcMap application host gets the editor wired up; any other non-null
                ' hook leaves the tool disabled.
                If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                    MapSession.MxApplication = hook
                    m_editor = EditorAccess.ats()
                    m_pEditorEvents = m_editor
                    m_enabled = m_canEnable
                Else
                    m_enabled = False
                End If
            End If


        Catch exc As Exception
            Dim Result As MsgBoxResult
            Result = MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.atr(71))
        End Try

    End Sub

    ''' <summary>
    ''' Always reports enabled, whatever m_enabled was set to in OnCreate.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim pEnvelope As IEnvelope = Nothing
        Dim pPoint As IPoint = Nothing
        Dim pMyVie As IScreenDisplay = Nothing
        Dim spath As String

        Dim set_layer As String

        pPoint = Nothing

        Try
            ' S prompts for a selection layer, D clears the choice back to the sentinel, and any
            ' other key only re-saves the settings.
            If keyCode = Keys.S Then
                set_layer = SettingsAccessor.Settings.Selection_Layer
                Dim l_as As New PromptDialog
                pMyVie = MapSession.MxApplication.Display
                ' Converts the last mouse-move pixel position into map coordinates, so the prompt
                ' is placed relative to where the cursor last was.
                pPoint = pMyVie.DisplayTransformation.ToMapPoint(x_pos, y_pos)

                pEnvelope = pPoint.Envelope
                ' Expands the point's envelope in place by a factor of 1.1 on each axis before it
                ' is passed to the dialog.
                pEnvelope.Expand(1.1, 1.1, True)

                spath = l_as.getModalResult(ResourceStrings.atr(51832), ResourceStrings.atr(51845), _
                                                set_layer, pEnvelope, ResourceStrings.atr(26184), True, True)

                ' An empty result from the dialog means no layer was picked, so the setting falls
                ' back to the sentinel that OnMouseDown reads as the editor's current layer.
                If Len(spath) > 0 Then
                    SettingsAccessor.Settings.Selection_Layer = spath
                Else
                    SettingsAccessor.Settings.Selection_Layer = ResourceStrings.atr(51880)
                End If
            ElseIf keyCode = Keys.D Then
                SettingsAccessor.Settings.Selection_Layer = ResourceStrings.atr(51880)
            End If
            ' Saved after every key press, including keys that changed nothing.
            SettingsAccessor.Settings.Save()

        Catch exc As Exception
            Dim Result As MsgBoxResult
            Result = MsgBox(Err.Description + ResourceStrings.atr(51921), MsgBoxStyle.OkOnly, Nothing)
        Finally
            pMyVie = Nothing
            pPoint = Nothing
            pEnvelope = Nothing
        End Try
    End Sub

    Public Overrides Sub OnClick()
    End Sub

    ''' <summary>
    ''' Returning True tells ArcMap the tool handled the right-click, which suppresses the default
    ''' context menu.
    ''' </summary>
    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        OnContextMenu = True
    End Function

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim thisDoc As IMxDocument = Nothing
        Dim thisMap As IMap = Nothing
        Dim thisView As IActiveView = Nothing
        Dim thisUID As UID = New UIDClass
        Dim thisEditor As IEditor
        Dim editLayers As IEditLayers
        Dim centralLayer As IFeatureLayer
        Dim clickLayer As IFeatureLayer
        Dim thisFeatureClass As IFeatureClass
        Dim thisGeodataset As IGeoDataset
        Dim thisSpatialReference As ISpatialReference
        Dim thisSelectionSet As ISelectionSet
        Dim thisFeatureSelection As IFeatureSelection

        Dim thisSpatialFilter As ISpatialFilter
        Dim ModKey As Integer
        Dim thisApp As IApplication
        Dim pRubberPoly As IRubberBand
        Dim pPoly As IPolygon
        Dim thisExtent As IEnvelope
        Dim tmplayer_name As String

        Try

            thisEditor = EditorAccess.ats()
            thisApp = MapSession.MxApplication
            thisDoc = thisApp.Document
            thisMap = thisDoc.FocusMap
            thisView = thisMap

            editLayers = thisEditor
            centralLayer = editLayers.CurrentLayer


            tmplayer_name = SettingsAccessor.Settings.Selection_Layer
            ' The sentinel value means "use the edit target layer", which exists only during an
            ' edit session, so selection is refused when not editing.
            If tmplayer_name = ResourceStrings.atr(51880) Then
                ' Evaluated as (EditState = esriStateEditing) = False, which is true whenever the
                ' editor is not editing.
                If thisEditor.EditState = esriEditState.esriStateEditing = False Then
                    MsgBox(ResourceStrings.atr(51966), MsgBoxStyle.OkOnly, Nothing)
                    Return
                End If
                clickLayer = centralLayer
            Else

                ' A stored layer name may no longer match any layer in the map.
                clickLayer = GeoHelper.ETGetLayerByName(tmplayer_name)
                If clickLayer Is Nothing Then
                    ' The stale name is replaced by the sentinel and saved, so later clicks go
                    ' straight to the editor's current layer.
                    SettingsAccessor.Settings.Selection_Layer = ResourceStrings.atr(51880)
                    SettingsAccessor.Settings.Save()
                    If centralLayer Is Nothing Then
                        Dim result As MsgBoxResult
                        result = MsgBox(ResourceStrings.atr(51966), MsgBoxStyle.OkOnly, Nothing)
                        Return
                    End If
                    clickLayer = centralLayer
                End If

            End If

            ' Hidden layers are rejected with a message rather than selected silently.
            If clickLayer.Visible = False Then
                Dim result As MsgBoxResult
                result = MsgBox(ResourceStrings.atr(52025), MsgBoxStyle.OkOnly, Nothing)
                Return
            End If

            thisFeatureClass = clickLayer.FeatureClass
            thisGeodataset = thisFeatureClass
            thisSpatialReference = thisGeodataset.SpatialReference

            'Set up a new RubberPolygon at map scale.

            pRubberPoly = New RubberPolygon

            'Call the Rubber Polygon's TrackNew event.

            pPoly = pRubberPoly.TrackNew(thisView.ScreenDisplay, Nothing)

            ' TrackNew returns Nothing when the sketch is abandoned, so nothing is selected or
            ' refreshed.
            If pPoly Is Nothing Then
                Exit Sub
            End If

            'Project the Polygon to the spatial reference of the layer

            If Shift = 1 Then
                ' Only Shift alone counts: Shift is 1, so Shift plus Ctrl gives 3 and still makes
                ' a new selection.
                ModKey = 1
            Else
                ModKey = 0
            End If

            ' The sketch is in map coordinates. Its envelope is taken before projecting so the
            ' later redraw uses map-space bounds. Project then moves the polygon into the layer's
            ' coordinate system so the filter matches the data.
            pPoly.SpatialReference = thisMap.SpatialReference
            thisExtent = pPoly.Envelope
            pPoly.Project(thisSpatialReference)

            thisSpatialFilter = New SpatialFilter
            With thisSpatialFilter
                .GeometryField = thisFeatureClass.ShapeFieldName
                ' Returned shapes are requested in the layer's own spatial reference, the same one
                ' the query polygon was projected into.
                .set_OutputSpatialReference(.GeometryField, thisSpatialReference)
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                .Geometry = pPoly
            End With

            ' Refreshing the selection phase before and after SelectFeatures redraws both the old
            ' and the new selection.
            thisView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)

            thisFeatureSelection = clickLayer
            ' ModKey 1 adds the features the polygon intersects to the current selection;
            ' otherwise they replace it.
            If ModKey = 1 Then
                thisFeatureSelection.SelectFeatures(thisSpatialFilter, esriSelectionResultEnum.esriSelectionResultAdd, False)
            Else
                thisFeatureSelection.SelectFeatures(thisSpatialFilter, esriSelectionResultEnum.esriSelectionResultNew, False)
            End If
            Dim pEvents As ISelectionEvents

            ' SelectFeatures does not notify map listeners here, so SelectionChanged is raised on
            ' the map explicitly.
            pEvents = thisMap
            pEvents.SelectionChanged()

            thisView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
            ' Only the area under the sketched polygon is redrawn in the geography phase.
            thisView.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, thisExtent)

            ' Jumping out of the Try still runs the Finally block before the label is reached.
            GoTo Outahere


        Catch exc As Exception
            MsgBox(ResourceStrings.atr(339) + CStr(Err.Number) + ResourceStrings.atr(352) + Err.Description + _
            ResourceStrings.atr(357) + Err.Source + ResourceStrings.atr(52374), MsgBoxStyle.OkOnly, Nothing)
        Finally
            ' The map document objects are passed to the release helper; the other locals are only
            ' set to Nothing.
            MapHelpers.ETReleaseObject(thisDoc)
            MapHelpers.ETReleaseObject(thisMap)
            MapHelpers.ETReleaseObject(thisView)
            thisEditor = Nothing
            editLayers = Nothing
            clickLayer = Nothing
            centralLayer = Nothing
            thisFeatureClass = Nothing
            thisSpatialReference = Nothing
            thisGeodataset = Nothing
            thisSelectionSet = Nothing
            thisFeatureSelection = Nothing
            thisSpatialFilter = Nothing
            thisExtent = Nothing
        End Try

Outahere:
        Return

    End Sub

    Public Overrides Sub OnMouseMove( _
        ByVal Button As Integer, ByVal Shift As Integer, _
        ByVal X As Integer, ByVal Y As Integer)
        Try
            ' The position is stored only for OnKeyUp; moving the mouse triggers no selection.
            x_pos = X
            y_pos = Y


        Catch exc As Exception
            Dim Result As MsgBoxResult
            Result = MsgBox(ResourceStrings.atr(339) + CStr(Err.Number) + ResourceStrings.atr(352) + Err.Description + _
            ResourceStrings.atr(357) + Err.Source + ResourceStrings.atr(52443), MsgBoxStyle.OkOnly, Nothing)
        End Try


    End Sub

    Public Overrides Sub OnMouseUp( _
        ByVal Button As Integer, ByVal Shift As Integer, _
        ByVal X As Integer, ByVal Y As Integer)
    End Sub


End Class
End Namespace
