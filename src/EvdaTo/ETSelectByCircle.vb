' Provides an ArcMap tool that selects features of one layer with a circle the user drags on the
' map. OnMouseMove records the pointer position, and OnKeyUp uses it. The S key opens a prompt at
' that spot to set the selection layer name kept in the shared settings, and the D key resets that
' name. OnMouseDown reads the same setting to pick the layer, tracks the circle, turns it into a
' polygon in the layer's spatial reference and runs a spatial-filter selection. The shared
' register functions add or remove the class in the ArcMap command category.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports Support

Namespace EvdaTo
''' <summary>
''' Exposed to COM under a fixed ProgId so ArcMap can create the tool through its component
''' category; BaseTool supplies the caption, bitmap and cursor plumbing filled in by the
''' constructor.
''' </summary>
<ComClass(ETSelectByCircle.ClassId, ETSelectByCircle.InterfaceId, ETSelectByCircle.EventsId), _
     ProgId("RenveTia10.ETSelectByCircle")> _
Public NotInheritable Class ETSelectByCircle : Inherits BaseTool

#Region "Class GUIDs"
    ' These GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "64fc4f71-d1ae-418e-b76b-b92086fff75b"
    Public Const InterfaceId As String = "5e077df8-f758-4b45-9ed0-b95748632f8d"
    Public Const EventsId As String = "d561158c-61db-4c3a-9736-7a1c076438aa"
#End Region

#Region "Members"
    ''' <summary>
    ''' Set in OnCreate from EditorAccess; the same object is also held in m_pEditorEvents, typed as
    ''' the Editor class so Visual Basic can bind its events.
    ''' </summary>
    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    Private m_bToolEnabled As Boolean
    ''' <summary>
    ''' Last pointer position in screen pixels, written by OnMouseMove and read by OnKeyUp, because
    ''' key events carry no coordinates; both stay 0 until the pointer first moves over the display.
    ''' </summary>
    Private m_nX As Integer
    Private m_nY As Integer
#End Region

#Region "Constructor"

    ''' <summary>
    ''' Weak references record every instance built without keeping any of them alive; the lock
    ''' guards concurrent constructors adding to the shared list.
    ''' </summary>
    Private Shared s_refsToThis As New List(Of WeakReference)

    Sub New()
        SyncLock (s_refsToThis)
            s_refsToThis.Add(New WeakReference(Me))
        End SyncLock

        ' Caption and status message share one resource string, so changing that entry changes
        ' both.
        MyBase.m_category = ResourceStrings.GetString(71)
        MyBase.m_caption = ResourceStrings.GetString(52512)
        MyBase.m_message = ResourceStrings.GetString(52512)
        MyBase.m_toolTip = ResourceStrings.GetString(52545)
        MyBase.m_name = ResourceStrings.GetString(52652)
        MyBase.m_helpID = 1026
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.select_by_circle

        Try
            ' The cursor is built from embedded image bytes; if that fails, m_cursor is left unset
            ' and the base class falls back to its default.
            Dim ms_CursorMemStream As New IO.MemoryStream(ImageResources.Select_Rect_ET)
            m_cursor = New Windows.Forms.Cursor(ms_CursorMemStream)
        Catch ex As Exception
            'do nothing, default to arrow
        End Try
    End Sub

#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Run by COM registration tools; the ComVisible(False) attribute keeps these helpers off the
    ''' COM interface.
    ''' </summary>
    <ComVisible(False), ComRegisterFunction()> Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComVisible(False), ComUnregisterFunction()> Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As System.Type)
        ' Registration and unregistration format the same resource string with the class GUID, so
        ' unregistering removes exactly the key that was added.
        Dim strRegKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(strRegKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As System.Type)
        Dim strRegKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(strRegKey)
    End Sub
#End Region

#Region "Overridden Class Methods"

    ''' <summary>
    ''' The hook must be an IMxApplication; it is stored in MapSession, where OnKeyUp and
    ''' OnMouseDown later read the display and document. Any failure is shown in a message box
    ''' instead of being rethrown.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf (hook) Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                    MapSession.MxApplication = hook

                    m_pEditor = EditorAccess.GetEditor()
                    m_pEditorEvents = m_pEditor

                    MyBase.m_enabled = m_bToolEnabled
                Else
                    MyBase.m_enabled = False
                End If
            End If
        Catch ex As Exception
            Dim retval As MsgBoxResult = MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try
        Return
    End Sub
    ''' <summary>
    ''' Reports the tool as available in every state, independent of the m_enabled value set in
    ''' OnCreate.
    ''' </summary>
    Public Overrides ReadOnly Property [Enabled]() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim pEnv As IEnvelope = Nothing
        Dim pScreenDisplay As IScreenDisplay = Nothing
        Dim pPoint As IPoint = Nothing
        Try
            ' keyCode is a virtual key code, and letter keys arrive as their uppercase character
            ' code, so pressing s with or without Shift gives 83, which equals Asc("S").
            If keyCode = Asc("S") Then
                Dim sSelLayer As String = SettingsAccessor.Settings.Selection_Layer

                Dim cform As New PromptDialog
                pScreenDisplay = MapSession.MxApplication.Display
                ' Converts the last recorded pixel position to map units; the point's envelope has
                ' zero size, so expanding it by the ratio 1.1 leaves it centred on the pointer.
                pPoint = pScreenDisplay.DisplayTransformation.ToMapPoint(m_nX, m_nY)
                pEnv = pPoint.Envelope
                pEnv.Expand(1.1, 1.1, True)
                Dim cReturn As String = cform.getModalResult(ResourceStrings.GetString(51832), ResourceStrings.GetString(51845), sSelLayer, pEnv, ResourceStrings.GetString(26184), True, True)
                ' An empty reply from the prompt, such as a blank entry, resets the setting to the
                ' resource value 51880, which OnMouseDown treats as "use the current edit layer".
                If Len(cReturn) > 0 Then
                    SettingsAccessor.Settings.Selection_Layer = cReturn
                Else
                    SettingsAccessor.Settings.Selection_Layer = ResourceStrings.GetString(51880)
                End If
            ElseIf keyCode = Asc("D") Then
                SettingsAccessor.Settings.Selection_Layer = ResourceStrings.GetString(51880)
            End If
            ' Save runs after every key release, including keys other than S and D.
            SettingsAccessor.Settings.Save()

        Catch ex As Exception
            Dim retval As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.GetString(51921), , Nothing)
        Finally
            pScreenDisplay = Nothing
            pPoint = Nothing
            pEnv = Nothing
        End Try
    End Sub
    Public Overrides Sub OnClick()
    End Sub
    ''' <summary>
    ''' Selects the features of the chosen layer that fall under a circle tracked from this click.
    ''' Left button uses intersection, right button uses containment, and Shift adds to the existing
    ''' selection.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pMxDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pActiveView As IActiveView = Nothing
        Dim pEditor As IEditor
        Dim pEditLayers As IEditLayers
        Dim pEditLayer As IFeatureLayer
        Dim pFeatureLayer As IFeatureLayer
        Dim pFeatureClass As IFeatureClass
        Dim pGeoDataset As IGeoDataset
        Dim pUID As UID = New UIDClass
        Dim pSpatialReference As ISpatialReference
        Dim pCircularArc As ICircularArc
        Dim pPolygon As IPolygon
        Dim pSegmentCol As ISegmentCollection
        Dim pSelectionSet As ISelectionSet
        Dim pFeatureSelection As IFeatureSelection
        Dim pSpatialFilter As ISpatialFilter
        Dim nSel As Integer
        Dim pCon As IApplication
        Dim pSelectionEvents As ISelectionEvents
        Dim sFeatureLayerName As String

        Dim Envelope As IEnvelope

        Try
            pEditor = EditorAccess.GetEditor()
            pCon = MapSession.MxApplication
            pMxDoc = pCon.Document
            pMap = pMxDoc.FocusMap
            pActiveView = pMap
            pEditLayers = pEditor
            pEditLayer = pEditLayers.CurrentLayer
            sFeatureLayerName = SettingsAccessor.Settings.Selection_Layer
            ' When the setting holds the resource value 51880, the current edit layer is used, but
            ' only during an edit session; otherwise the user is told and nothing is selected.
            If sFeatureLayerName = ResourceStrings.GetString(51880) Then
                If pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                    pFeatureLayer = pEditLayer ' pFeatureLayerOptional
                Else
                    Dim retval As MsgBoxResult = MsgBox(ResourceStrings.GetString(51966), , Nothing)
                    Exit Sub
                End If
            Else
                ' A stored name that no longer matches a layer is reset and saved, so later clicks
                ' use the edit layer; this click falls back to the edit layer at once if one
                ' exists.
                pFeatureLayer = GeoHelper.ETGetLayerByName(sFeatureLayerName)
                If pFeatureLayer Is Nothing Then
                    SettingsAccessor.Settings.Selection_Layer = ResourceStrings.GetString(51880)
                    SettingsAccessor.Settings.Save()
                    If pEditLayer Is Nothing Then
                        Dim retval As MsgBoxResult = MsgBox(ResourceStrings.GetString(51966), , Nothing)
                        Exit Sub
                    Else
                        pFeatureLayer = pEditLayer ' pFeatureLayerOptional
                    End If
                End If
            End If
            If pFeatureLayer.Visible = False Then
                MsgBox(ResourceStrings.GetString(52025))
                Exit Sub
            End If
            pFeatureClass = pFeatureLayer.FeatureClass
            pGeoDataset = pFeatureClass
            pSpatialReference = pGeoDataset.SpatialReference
            Dim pRubberCircle As IRubberBand = New RubberCircleClass
            ' TrackNew handles the whole drag until the button is released and returns the arc;
            ' Nothing means no circle was drawn, so the selection is left unchanged.
            pCircularArc = pRubberCircle.TrackNew(pActiveView.ScreenDisplay, Nothing)
            If pCircularArc Is Nothing Then
                Exit Sub
            End If

            ' A single full circular arc forms one closed ring, so adding it to a new Polygon
            ' yields the circle as an area.
            pSegmentCol = New Polygon
            pSegmentCol.AddSegment(pCircularArc)

            pPolygon = pSegmentCol

            ' Shift is a bit mask (1 Shift, 2 Ctrl, 4 Alt); only Shift alone gives 1, so
            ' Shift+Ctrl gives 3 and falls through to a new selection.
            If Shift = 1 Then
                nSel = esriSelectionResultEnum.esriSelectionResultAdd
            Else
                nSel = esriSelectionResultEnum.esriSelectionResultNew
            End If
            ' The tracked arc is in map coordinates, so the map's reference is assigned first. The
            ' envelope is taken before projecting so the later refresh stays in map units. The
            ' polygon is then projected into the feature class's reference so the filter compares
            ' like with like.
            pPolygon.SpatialReference = pMap.SpatialReference
            Envelope = pPolygon.Envelope
            pPolygon.Project(pSpatialReference)

            pSpatialFilter = New SpatialFilter
            With pSpatialFilter
                .GeometryField = pFeatureClass.ShapeFieldName
                .OutputSpatialReference(.GeometryField) = pSpatialReference
                ' Button 2 is the right mouse button: contains keeps only features lying wholly
                ' inside the circle; other buttons select any feature the circle touches.
                If Button = 2 Then
                    .SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
                Else
                    .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                End If
                .Geometry = pPolygon
            End With

            ' Refreshing the selection phase before and after SelectFeatures erases the old
            ' selection drawing and then draws the new one.
            pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
            pFeatureSelection = pFeatureLayer
            If nSel = esriSelectionResultEnum.esriSelectionResultAdd Then
                pFeatureSelection.SelectFeatures(pSpatialFilter, esriSelectionResultEnum.esriSelectionResultAdd, False)
            Else
                pFeatureSelection.SelectFeatures(pSpatialFilter, esriSelectionResultEnum.esriSelectionResultNew, False)
            End If
            pSelectionEvents = pMap

            ' Raising SelectionChanged on the map notifies listeners such as open attribute tables
            ' that the layer's selection changed.
            pSelectionEvents.SelectionChanged()
            pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
            ' Limits the geography redraw to the circle's envelope in map coordinates.
            pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeography, Nothing, Envelope)
        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) + CType(Err.Number, String) + _
                                            ResourceStrings.GetString(352) + Err.Description + _
                                            ResourceStrings.GetString(357) + Err.Source + _
                                            ResourceStrings.GetString(52374))
        Finally
            ' The Finally block also runs on each early Exit Sub. The document, map and view go
            ' through ETReleaseObject, while the other references are only cleared.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pActiveView)
            pEditor = Nothing
            pEditLayers = Nothing
            pFeatureLayer = Nothing
            pEditLayer = Nothing
            pFeatureClass = Nothing
            pSpatialReference = Nothing
            pGeoDataset = Nothing
            pSelectionSet = Nothing
            pFeatureSelection = Nothing
            pSpatialFilter = Nothing
            Envelope = Nothing
        End Try

    End Sub
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            ' Only the position is kept, for OnKeyUp; no drawing happens while the mouse moves.
            m_nX = X
            m_nY = Y

        Catch ex As Exception
            Dim retval As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) + CType(Err.Number, String) + _
                                            ResourceStrings.GetString(352) + Err.Description + _
                                            ResourceStrings.GetString(357) + Err.Source + _
                                            ResourceStrings.GetString(52443), , Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Left empty because TrackNew in OnMouseDown already consumes the drag through the button
    ''' release.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub


#End Region


End Class
End Namespace
