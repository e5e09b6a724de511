' An ArcMap editor tool that takes the one feature of the current edit layer found under a click
' and passes it, with a cutoff distance kept in the shared settings, to the shared GenFunRunner
' inside a single undoable edit operation. OnCreate binds the tool to the editor, and the editor's
' start and stop events recompute whether the tool is enabled. OnClick caches the focus map's view
' and display transformation and subscribes to its AfterDraw event. OnMouseMove records the
' pointer position so that OnKeyUp can open a dialog for the cutoff distance near the pointer.
' OnMouseDown performs the edit and aborts the operation if anything throws.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Editor
Imports Support
Namespace EvdaTo
<ComClass(ETChamferAll.ClassId, ETChamferAll.InterfaceId, ETChamferAll.EventsId), _
 ProgId("RenveTia10.ETChamferAll")> _
Public NotInheritable Class ETChamferAll
    Inherits BaseTool
#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM registration adds the class to the ArcMap commands category, so it appears in the
    ''' customize dialog; unregistration removes it with the same key.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The registry key is built by formatting the class GUID into a resource template, so
        ' registration and unregistration must use the same template to match.
        Dim regKey As String = String.Format(ResourceStrings.atr(1), registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(ResourceStrings.atr(1), registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub
#End Region

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "28e2d34a-7ba2-411b-9f9a-4b9258468dad"
    Public Const InterfaceId As String = "985c3926-30d6-4844-8e94-18cb2415af76"
    Public Const EventsId As String = "a1fbc7cc-5ef4-4d41-b19b-7bf505152589"
#End Region

    Private m_pEditor As IEditor
    ''' <summary>
    ''' Being WithEvents, assigning this field in OnCreate connects the OnStartEditing and
    ''' OnStopEditing handlers below.
    ''' </summary>
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    ''' <summary>
    ''' Assigned only in OnClick, so AfterDraw is not handled until the tool has been clicked at
    ''' least once.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map
    Private m_bEnabled As Boolean

    Private m_refreshState As String

    ''' <summary>
    ''' These three are set only by OnClick and are read by AfterDraw and OnKeyUp, which therefore
    ''' depend on OnClick having run first.
    ''' </summary>
    Private pActiveView As IActiveView
    Private pDispTrans As IDisplayTransformation
    Private pDisp As IScreenDisplay
    ''' <summary>
    ''' Pointer position in screen pixels, overwritten on every mouse move and used by OnKeyUp to
    ''' place the input dialog.
    ''' </summary>
    Private m_mouseX As Integer
    Private m_mouseY As Integer
    Private isAddLine As Boolean


    Public Sub New()
        MyBase.New()

        m_category = ResourceStrings.atr(71) 'register icon category
        m_caption = ResourceStrings.atr(57255)
        m_message = ResourceStrings.atr(57300)
        m_toolTip = ResourceStrings.atr(57347)
        m_name = ResourceStrings.atr(57513) 'unique id, non-localizable
        m_helpID = 1070
        m_helpFile = MapSession.HelpFilePath
        m_bitmap = ImageResources.chamfer_all

        ' If the embedded cursor image fails to load, the error is swallowed and the tool keeps
        ' the default cursor.
        Try
            Dim ms As New System.IO.MemoryStream(ImageResources.sel_new1)
            Me.m_cursor = New System.Windows.Forms.Cursor(ms)
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' The hook must be an ArcMap application; any other host leaves the tool disabled, and a null
    ''' hook leaves every field untouched.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                    MapSession.MxApplication = CType(hook, ESRI.ArcGIS.ArcMapUI.IMxApplication)
                    m_pEditor = EditorAccess.ats()
                    m_pEditorEvents = CType(m_pEditor, ESRI.ArcGIS.Editor.Editor)
                    ' m_bEnabled is worked out only when an edit session is already running as the
                    ' tool is created. Otherwise it stays False.
                    If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                        m_bEnabled = GeoHelper.da(ResourceStrings.atr(3078))
                    End If
                    m_enabled = m_bEnabled
                Else
                    ' Only m_enabled is cleared here; Enabled still returns m_bEnabled, which
                    ' defaults to False.
                    m_enabled = False
                End If
            End If
        Catch ex As Exception
            Dim intSelection As MsgBoxResult = MsgBox(Err.Description, vbOKOnly, ResourceStrings.atr(71))
        End Try
    End Sub

    ''' <summary>
    ''' This reads m_bEnabled, not m_enabled.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bEnabled
        End Get
    End Property

#Region "m_pEditorEvents_OnStartEditing"
    ''' <summary>
    ''' Enabled state is re-evaluated each time editing starts; if the check throws, the tool is
    ''' disabled and the error details are shown.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Try
            m_bEnabled = GeoHelper.da(ResourceStrings.atr(4537))
        Catch ex As Exception
            m_bEnabled = False
            Dim str As String() = {ResourceStrings.atr(339), Err.Number, ResourceStrings.atr(352), Err.Description, ResourceStrings.atr(357), Err.Source, ResourceStrings.atr(4546)}
            MsgBox(String.Concat(str))
        End Try
    End Sub
#End Region
#Region "m_pEditorEvents_OnStopEditing"
    ''' <summary>
    ''' Re-evaluates enabled state when editing stops; unlike the start handler, a failure here
    ''' leaves m_bEnabled at its previous value.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        Try
            m_bEnabled = GeoHelper.da(ResourceStrings.atr(4537))
        Catch ex As Exception
            Dim str As String() = {ResourceStrings.atr(339), Err.Number, ResourceStrings.atr(352), Err.Description, ResourceStrings.atr(357), Err.Source, ResourceStrings.atr(4629)}
            MsgBox(String.Concat(str))
        End Try
    End Sub
#End Region
#Region "m_pActiveViewEvents_AfterDraw"
    Private Sub m_pActiveViewEvents_AfterDraw(ByVal theDisplay As IDisplay, ByVal drawPhase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            ' Acts as a one-shot refresh: Refresh causes another draw, and switching
            ' m_refreshState first stops this handler from refreshing again on that draw.
            If m_refreshState = ResourceStrings.atr(94) Then
                pActiveView.Refresh()
                m_refreshState = ResourceStrings.atr(101)
            End If
        Catch ex As Exception
            Dim str As String() = {ResourceStrings.atr(339), Err.Number, ResourceStrings.atr(352), Err.Description, ResourceStrings.atr(357), Err.Source, ResourceStrings.atr(4698)}
            MsgBox(String.Concat(str))
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Caches the focus map view and its display transformation, and hooks its draw events, for the
    ''' key and draw handlers.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pApplication As IApplication
        Dim pMxDocument As IMxDocument
        pApplication = CType(MapSession.MxApplication, IApplication)
        pMxDocument = CType(pApplication.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
        pActiveView = pMxDocument.FocusMap
        pDispTrans = pActiveView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = pMxDocument.FocusMap
        pDisp = pActiveView.ScreenDisplay
    End Sub

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim cFrm As New NumericInputForm
        Try
            Dim pEnv As IEnvelope
            Dim pPoint As IPoint
            ' m_mouseX and m_mouseY hold the last position recorded by OnMouseMove. pDispTrans is
            ' set only in OnClick, so a key press before the tool was clicked ends in the Catch
            ' below.
            pPoint = pDispTrans.ToMapPoint(m_mouseX, m_mouseY)
            pEnv = pPoint.Envelope
            ' Passing True makes the expansion a ratio of the envelope's current size rather than
            ' an added distance.
            pEnv.Expand(1.1, 1.1, True)

            'code to dial in the distance from the left corner of the selected line, which will be used as cutoff point
            Dim dblCashew As Double
            ' Only the S key does anything; for other keys the point and envelope are computed and
            ' then discarded.
            If keyCode = Keys.S Then
                dblCashew = SettingsAccessor.Settings.Chamfer
                dblCashew = cFrm.getModalResult(ResourceStrings.atr(57098), CStr(dblCashew), ResourceStrings.atr(6825), False, pEnv)
                ' A result of zero or less leaves the stored distance unchanged, so only positive
                ' values reach the saved settings.
                If dblCashew > 0 Then
                    SettingsAccessor.Settings.Chamfer = dblCashew
                    SettingsAccessor.Settings.Save()
                End If
            End If
        Catch ex As Exception
            Dim intSelection As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.atr(106), vbOKOnly)
        End Try
    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    ''' <summary>
    ''' A click must hit exactly one feature of the current edit layer, and a positive cutoff
    ''' distance must already be saved, before any edit is made.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim ReturnValue As Boolean
        Dim theCutoffPoint As Double
        Dim featureCount As Integer
        Dim pActView As IActiveView
        Dim pEditLayers As IEditLayers
        Dim axh As IEditor
        Dim pbSearchGeom As IEnvelope
        Dim pFCb As IFeatureClass = Nothing
        Dim pFeatCur As IFeatureCursor = Nothing
        Dim pEditFL As IFeatureLayer
        Dim pbDat As IGeoDataset
        Dim pbSR As ISpatialReference
        Dim myMap As IMap = Nothing
        Dim pCursor1 As IMouseCursor
        Dim pMxDoc As IMxDocument = Nothing
        Dim pInvalidArea As ESRI.ArcGIS.Geodatabase.IInvalidArea
        Dim pRubberBand As IRubberBand
        Dim bAddressOver As Boolean
        Dim app As IApplication
        Dim pFeat As IFeature
        Dim prjSR1 As ISpatialReference
        Dim pTopLeftPoint As IPoint
        Dim bOpStarted As Boolean = False
        Try
            ' The runner is created lazily once and then shared through MapSession by later
            ' clicks.
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRun
            axh = EditorAccess.ats()
            Me.isAddLine = True

            app = MapSession.MxApplication
            pMxDoc = app.Document
            myMap = pMxDoc.FocusMap

            prjSR1 = myMap.SpatialReference
            pActView = myMap
            pEditLayers = m_pEditor

            theCutoffPoint = SettingsAccessor.Settings.Chamfer
            ' Without a positive distance from a previous S key entry, the user is told and
            ' nothing is searched or edited.
            If theCutoffPoint <= 0 Then
                MsgBox(ResourceStrings.atr(57131), MsgBoxStyle.OkOnly, ResourceStrings.atr(71))
                Exit Sub
            End If
            pTopLeftPoint = pActView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            pbSearchGeom = pTopLeftPoint.Envelope

            ' With asRatio False the tolerance is added on every side: a click at (100, 200) with
            ' tolerance 3 gives an envelope from 97 to 103 in x and 197 to 203 in y, in map units.
            pbSearchGeom.Expand(pMxDoc.SearchTolerance, pMxDoc.SearchTolerance, False)

            pEditLayers = m_pEditor
            pEditFL = pEditLayers.CurrentLayer
            pFCb = pEditFL.FeatureClass
            pbDat = pFCb
            pbSR = pbDat.SpatialReference

            ' The envelope is tagged with the map's spatial reference and then projected into the
            ' feature class's own, so the search runs in the data's coordinates.
            pbSearchGeom.SpatialReference = prjSR1
            pbSearchGeom.Project(pbSR)

            featureCount = GeoHelper.CountFeatures(pbSearchGeom, pFCb, pbSR, ResourceStrings.atr(266))

            ' Zero hits or several overlapping hits both only beep, avoiding an edit on an
            ' ambiguous click.
            If featureCount <> 1 Then
                Beep()
                Exit Sub
            End If

            ' The click point is projected the same way as the envelope so both use the feature
            ' class's coordinates.
            pTopLeftPoint.SpatialReference = prjSR1
            pTopLeftPoint.Project(pbSR)

            ' Collects the screen area touched by the edit so that only that region is redrawn
            ' afterwards.
            pInvalidArea = New InvalidAreaClass()
            pInvalidArea.Display = m_pEditor.Display

            bAddressOver = SettingsAccessor.Settings.AddressOver

            pFeatCur = GeoHelper.GetFeatureCursor(pbSearchGeom, pFCb, pbSR, ResourceStrings.atr(266), ResourceStrings.atr(287))
            pFeat = pFeatCur.NextFeature()
            If pFeat Is Nothing Then
                Beep()
                Exit Sub
            End If

            pCursor1 = New MouseCursorClass()
            pCursor1.SetCursor(2)

            ' bOpStarted tracks whether an edit operation is open, so the Catch aborts only an
            ' operation that was started and not yet stopped.
            m_pEditor.StartOperation()
            bOpStarted = True
            ReturnValue = MapSession.GenFunRunner.ET_ChamferAllRun(pFeatCur, pFCb, pFeat, pInvalidArea, theCutoffPoint, False, CType(MapSession.MxApplication, AppRef))
            ' The redraw is issued across all screen caches before the operation is closed.
            pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)
            m_pEditor.StopOperation(ResourceStrings.atr(57226))
            bOpStarted = False
            ' The table view of the edited layer is refreshed only after the operation has been
            ' committed.
            TableRefresher.ET_RefreshTable(pEditFL)

        Catch ex As Exception
            ' Aborting rolls back any partial edits so a failed run leaves no half-finished change
            ' in the undo stack.
            If bOpStarted Then m_pEditor.AbortOperation()
            Dim str As String() = {ResourceStrings.atr(339), Err.Number, ResourceStrings.atr(352), Err.Description, ResourceStrings.atr(357), Err.Source, ResourceStrings.atr(4765)}
            MsgBox(String.Concat(str))
        Finally
            ' These COM references are released on every exit path, including the early Exit Sub
            ' returns inside the Try.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(myMap)
            MapHelpers.ETReleaseObject(pFeatCur)

            axh = Nothing
            pActView = Nothing
            pbSearchGeom = Nothing
            pRubberBand = Nothing
            pEditLayers = Nothing
            pEditFL = Nothing
            pFCb = Nothing
            pbSR = Nothing
            pInvalidArea = Nothing
            pCursor1 = Nothing
            pbDat = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Only stores the pointer position; nothing is drawn while the mouse moves.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            m_mouseX = X
            m_mouseY = Y
        Catch ex As Exception
            Dim str As String() = {ResourceStrings.atr(339), Err.Number, ResourceStrings.atr(352), Err.Description, ResourceStrings.atr(357), Err.Source, ResourceStrings.atr(4808)}
            MsgBox(String.Concat(str))
        End Try
    End Sub

    ''' <summary>
    ''' All editing happens on mouse down, so release needs no handling.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

End Class
End Namespace
