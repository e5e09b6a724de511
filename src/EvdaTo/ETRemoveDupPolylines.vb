' Implements an ArcMap editing tool that removes duplicate polylines from the current edit layer
' inside a rectangle the user drags. The class registers itself as a COM tool, and its Enabled
' state follows the editor's start and stop editing events. OnClick caches the focus map's view
' and display objects for later handlers. OnMouseDown does the work: it tracks the rectangle,
' projects it into the layer's spatial reference, and counts the features. It then runs the
' removal inside one edit operation, redraws the affected area and refreshes the layer's table.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports System.IO
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports Support

Namespace EvdaTo
<ComClass(ETRemoveDupPolylines.ClassId, ETRemoveDupPolylines.InterfaceId, ETRemoveDupPolylines.EventsId), _
    ProgId("RenveTia10.ETRemoveDupPolylines")> _
Public NotInheritable Class ETRemoveDupPolylines
    Inherits BaseTool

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
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces produce literal braces around the GUID, giving a key such as
        ' HKEY_CLASSES_ROOT\CLSID\{91ae725d-aa5c-4afe-9ac7-e79dca63133e} for ClassId.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' These GUIDs are the COM identity used by the ComClass attribute; changing them makes the
    ''' registered tool a different COM class.
    ''' </summary>
    Public Const ClassId As String = "91ae725d-aa5c-4afe-9ac7-e79dca63133e"
    Public Const InterfaceId As String = "62eacab1-c4e9-445b-96d3-05911d6a5b5d"
    Public Const EventsId As String = "93a2d432-088b-4cdc-90f0-e2b9747aa368"

#Region "Class definition"
    Private m_pEditor As IEditor

    ''' <summary>
    ''' Declared WithEvents so that assigning the editor in OnCreate wires the OnStartEditing and
    ''' OnStopEditing handlers below.
    ''' </summary>
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    ''' <summary>
    ''' Assigned in OnClick, which subscribes AfterDraw to the focus map that is current at that
    ''' click.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map

    Public Sub New()

        MyBase.m_category = TXT_CATEGORY
        MyBase.m_caption = TXT_TOOL_TITTLE
        MyBase.m_message = TXT_TOOL_DES
        MyBase.m_toolTip = "Select Polylines"
        MyBase.m_name = "RemoveDupPolylines"
        MyBase.m_helpID = 1033
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.removeDupPolylines1

        Try
            ' If the embedded cursor resource cannot be read, the error is swallowed and m_cursor
            ' is left unset.
            Dim cursorStream As New MemoryStream(ImageResources.Select_Rect_ET)
            MyBase.m_cursor = New System.Windows.Forms.Cursor(cursorStream)
        Catch ex As Exception

        End Try

    End Sub

#Region "Name Space Modle Level Stuff"
    '**************************************************************
    ' Class Substitute for the cCommon Object
    '**************************************************************
    Private m_bEnabled As Boolean
    ''' <summary>
    ''' Only the value "Fast" has an effect, in the AfterDraw handler.
    ''' </summary>
    Private m_refreshState As String

    Private ActiveView As IActiveView
    Private m_pDisplayTransformation As IDisplayTransformation
    Private pScreenDisplay As IScreenDisplay

#End Region

#Region "Control Flire And init"
    ''' <summary>
    ''' intialize various objects used by the tool when called by the host
    ''' </summary>
    ''' <param name="hook"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' A hook of Nothing leaves the enabled state untouched; a non-ArcMap hook disables the
            ' tool.
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = hook

                    m_pEditor = EditorAccess.GetEditor()
                    ' Assigning the IEditor to the WithEvents field is what starts delivery of the
                    ' editing events.
                    m_pEditorEvents = m_pEditor

                    ' m_bEnabled stays False until m_pEditorEvents_OnStartEditing or m_pEditorEvents_OnStopEditing sets it.
                    MyBase.m_enabled = m_bEnabled
                Else
                    MyBase.m_enabled = False
                End If
            End If
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, TXT_CATEGORY)
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get

            ' Returns the field set by the editor events rather than MyBase.m_enabled, so the
            ' value always reflects the latest start or stop of editing.
            Return m_bEnabled
        End Get
    End Property

    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Try
            ' Re-evaluated on each editing session start, so the tool is enabled only when
            ' GeoHelper allows editing for this operation.
            m_bEnabled = GeoHelper.ET_EdittingIsAllowed(TXT_REMOVE_DUP_POLYLINE_MSG)

        Catch d As Exception
            ' If the check fails, the tool is disabled. m_pEditorEvents_OnStopEditing keeps the previous value
            ' instead.
            m_bEnabled = False
            MsgBox(AN_ERRER & Err.Number & vbCrLf & AN_DES & Err.Description & vbCrLf & AN_IN & Err.Source & TXT_remove_dup_polylies_init & vbCrLf & CONTACT, MsgBoxStyle.OkOnly)
        End Try

    End Sub

    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        Try
            ' Evaluated again when editing stops, so the enabled state is never left at the value
            ' from the session that just ended.
            m_bEnabled = GeoHelper.ET_EdittingIsAllowed(TXT_REMOVE_DUP_POLYLINE_MSG)

        Catch d As Exception
            MsgBox(AN_ERRER & Err.Number & vbCrLf & AN_DES & Err.Description & vbCrLf & AN_IN & Err.Source & TXT_remove_dup_polylies_init & vbCrLf & CONTACT, MsgBoxStyle.OkOnly)
        End Try
    End Sub


    Private Sub m_pActiveViewEvents_AfterDraw(ByVal display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try

            ' Refresh triggers another draw and thus another AfterDraw, so the flag is cleared
            ' after one refresh to keep the redraw from repeating endlessly.
            If m_refreshState = "Fast" Then
                ActiveView.Refresh()
                m_refreshState = ""
            End If
        Catch x As Exception
            MsgBox(AN_ERRER & Err.Number & vbCrLf & AN_DES & Err.Description & vbCrLf & AN_IN & Err.Source & TXT_glfastdraw & vbCrLf & CONTACT)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Caches the view, display transformation and screen display. OnKeyUp depends on
    ''' m_pDisplayTransformation, so a key press before the first click fails and ends in its Catch.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim m_app As IApplication
        Dim Active_Mx_Document As IMxDocument
        m_app = MapSession.MxApplication
        Active_Mx_Document = m_app.Document
        ActiveView = Active_Mx_Document.FocusMap
        m_pDisplayTransformation = ActiveView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = Active_Mx_Document.FocusMap
        pScreenDisplay = ActiveView.ScreenDisplay

    End Sub

    ''' <summary>
    ''' Last mouse position in screen pixels, written by OnMouseMove and read by OnKeyUp.
    ''' </summary>
    Dim dataX As Integer
    Dim dataY As Integer
    ''' <summary>
    ''' True only while the rubber band in OnMouseDown is being tracked.
    ''' </summary>
    Dim is_operation_open As Boolean

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)


        Dim pEnv1 As IEnvelope
        Dim pp As IPoint
        Dim FuzzyKey As Double
        Dim choiceDialog As New ChoiceWithOptionsDialog
        Try
            ' Converts the last recorded pixel position to map coordinates and scales the point's
            ' envelope by 1.1 about its centre.
            pp = m_pDisplayTransformation.ToMapPoint(dataX, dataY)
            pEnv1 = pp.Envelope
            pEnv1.Expand(1.1, 1.1, True)

            ' A fuzzy value is computed only for the S key; all other keys stop after the envelope
            ' step.
            If keyCode = System.Windows.Forms.Keys.S Then
                FuzzyKey = MapHelpers.getFuzzyValue(pEnv1)
            End If
        Catch
            MsgBox(Err.Description & " : No Resulta could be generated to search by data. Check data selection info,")
        End Try
    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)


        Dim featureCount As Integer
        Dim mFact As Double
        Dim FeatText As IFeatureClass
        Dim LyrFeatureLayer As IFeatureLayer
        Dim Mgeodataset As IGeoDataset
        Dim pSrc As ISpatialReference
        Dim pMap As IMap = Nothing
        Dim rubberEnv As IRubberBand
        Dim new_Env As IEnvelope
        Dim pEditLayers As IEditLayers
        Dim pEditor As IEditor
        Dim ActiveView As IActiveView
        Dim mApp As IApplication
        Dim pMxDoc As IMxDocument = Nothing
        Dim pArea As IArea
        Dim pCursor As IFeatureCursor = Nothing
        Dim pMouseCursor As IMouseCursor
        Dim pInvalidArea As IInvalidArea
        Dim is_editing As Boolean
        Dim op_started As Boolean

        Try
            'need this object to run functions
            If MapSession.GenFunRunner Is Nothing Then
                ' Created lazily on the first mouse down and shared through MapSession for later
                ' calls.
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRun
            End If

            'get the editor
            pEditor = EditorAccess.GetEditor()
            is_operation_open = True

            'check if edit is on
            is_editing = MapHelpers.IsEditing(pEditor)
            mApp = MapSession.MxApplication
            pMxDoc = mApp.Document
            pMap = pMxDoc.FocusMap
            ActiveView = pMap
            pEditLayers = pEditor
            rubberEnv = New RubberEnvelope

            ' Blocks while the user drags the rectangle; the envelope comes back in the map's
            ' spatial reference.
            new_Env = rubberEnv.TrackNew(pMxDoc.ActiveView.ScreenDisplay, Nothing)
            is_operation_open = False

            ' Leaving here happens before any edit operation starts, so nothing needs aborting.
            If new_Env Is Nothing Then Exit Sub

            ' The rectangle always acts on the editor's current target layer, not on whichever
            ' layer the user sees selected.
            LyrFeatureLayer = pEditLayers.CurrentLayer
            FeatText = LyrFeatureLayer.FeatureClass

            mFact = SettingsAccessor.Settings.Fuzzy
            ' A configured fuzzy value of zero or below, such as 0, falls back to the factor
            ' derived from the feature class.
            If mFact <= 0 Then mFact = MapHelpers.GF_Fuzzy_Factor(FeatText)

            Mgeodataset = FeatText
            pSrc = Mgeodataset.SpatialReference

            new_Env.SpatialReference = pMap.SpatialReference
            ' The envelope is tagged with the map's reference and then projected into the feature
            ' class's reference, so the count and cursor queries use the stored coordinates.
            new_Env.Project(pSrc)
            featureCount = GeoHelper.CountFeatures(new_Env, FeatText, pSrc, GF_DB_ID)
            ' An empty rectangle ends here before StartOperation, so no empty entry lands on the
            ' undo stack.
            If featureCount <= 0 Then Exit Sub
            pArea = new_Env

            ' Recomputes the fuzzy factor at the rectangle's centroid, converting between the
            ' layer's and the map's spatial references.
            mFact = MapHelpers.GF_Fuzzy_Factor_v10(pArea.Centroid, mFact, pSrc, pMap.SpatialReference)

            pInvalidArea = New InvalidArea
            pInvalidArea.Display = pEditor.Display

            pEditor.StartOperation()
            ' Tracks whether an operation is open so the Catch aborts only an operation that
            ' actually started.
            op_started = True
            pCursor = GeoHelper.GetFeatureCursor(new_Env, FeatText, pSrc, GF_DB_ID, F_ID_Sort)


            'add cursor
            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)

            Dim is_removed As Boolean
            ' Receives the cursor, the feature count and the invalid area, which the removal
            ' routine can extend with the areas that need redrawing.
            is_removed = MapSession.GenFunRunner.ET_RemoveDupPolylines(FeatText, pCursor, featureCount, pInvalidArea, CType(MapSession.MxApplication, AppRef))

            ' Redraws every screen cache over the collected area before the operation closes.
            pInvalidArea.Invalidate(CShort(esriScreenCache.esriAllScreenCaches))
            ' Closes the operation as one undoable step named by TXT_REMOVE_DUP_POLYLINE, then
            ' clears the flag so a later failure does not abort it.
            pEditor.StopOperation(TXT_REMOVE_DUP_POLYLINE)
            op_started = False

            ' Refreshes any open attribute table of the layer so removed rows disappear.
            TableRefresher.ET_RefreshTable(LyrFeatureLayer)

        Catch b As Exception
            ' Rolls back every edit made since StartOperation when anything inside the operation
            ' throws.
            If op_started Then pEditor.AbortOperation()
            MsgBox(AN_ERRER & Err.Number & vbCrLf & AN_DES & Err.Description & vbCrLf & AN_IN & Err.Source & TXT_remove_dup_polylies & vbCrLf & CONTACT)
        Finally
            ' The document, map and cursor go through ETReleaseObject; the other references are
            ' only set to Nothing.
            Call MapHelpers.ETReleaseObject(pMxDoc)
            Call MapHelpers.ETReleaseObject(pMap)
            Call MapHelpers.ETReleaseObject(pCursor)
            pEditor = Nothing
            ActiveView = Nothing
            new_Env = Nothing
            rubberEnv = Nothing
            pEditLayers = Nothing
            LyrFeatureLayer = Nothing
            FeatText = Nothing
            pSrc = Nothing
            pInvalidArea = Nothing
            pMouseCursor = Nothing
            Mgeodataset = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Only records the pointer position; the key handlers read it later because they receive no
    ''' coordinates.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            dataX = X
            dataY = Y
        Catch x_Exception As Exception
            Dim eror As Exception = x_Exception
            MsgBox(AN_ERRER & Err.Number & vbCrLf & AN_DES & Err.Description & vbCrLf & AN_IN & Err.Source & TXT_mouse_move & vbCrLf & CONTACT)
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

#End Region

End Class
End Namespace
