' Implements an ArcMap editing tool that applies a fillet-all operation to the single feature
' clicked in the editor's current layer, using a stored distance setting. OnCreate binds the tool
' to the editor and its events, which keep the enabled flag current as editing starts and stops.
' OnClick caches the focus map's view and display transformation, and OnMouseMove records the
' pointer position. OnKeyUp relies on both to prompt for a new distance when S is released.
' OnMouseDown finds the feature under the click and runs the whole operation inside one editor
' operation, which it aborts if an error occurs.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports Support

Namespace EvdaTo
<ComClass(ETFilletAll.ClassId, ETFilletAll.InterfaceId, ETFilletAll.EventsId), _
ProgId("RenveTia10.ETFilletAll")> Public NotInheritable Class ETFilletAll
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' These fixed COM identities are what registration and any saved customizations refer to, so
    ''' changing them makes the tool a different COM class.
    ''' </summary>
    Public Const ClassId As String = "c392f4ed-f963-4a24-bd73-1f921818f956"
    Public Const InterfaceId As String = "8f680ca0-35bf-4801-a9ec-77d540501ea7"
    Public Const EventsId As String = "7ef44e6e-1edf-4f6b-ac1b-5d7aab295289"
#End Region

#Region "Private Class Members"
    Private m_Editor As IEditor
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    Private WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map
    Private m_Enabled As Boolean
    Private m_Event As String
    Private m_pActiveView As IActiveView
    Private m_DisplayTransformation As IDisplayTransformation
    Private m_pScreenDisplay As IScreenDisplay
    Private m_x As Integer
    Private m_y As Integer
    Private m_Bool As Boolean
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ETRegister(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ETUnregister(registerType)
    End Sub
#End Region

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Builds the registry key by formatting the type's GUID into a resource format string, then
    ''' adds the tool to the ArcMap commands category so ArcMap can list it.
    ''' </summary>
    Private Shared Sub ETRegister(ByVal o As System.Type)

        Dim strRegKey As String
        strRegKey = String.Format(ResourceStrings.GetString(1), o.GUID)

        'Registers ARCMAP commands
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(strRegKey)

    End Sub

    ''' <summary>
    ''' Uses the same GUID-based key as ETRegister, so the two must stay in step for removal to find
    ''' the entry.
    ''' </summary>
    Private Shared Sub ETUnregister(ByVal o As System.Type)

        Dim strRegKey As String
        strRegKey = String.Format(ResourceStrings.GetString(1), o.GUID)

        'Unregisters ARCMAP commands
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(strRegKey)

    End Sub

#End Region

    ''' <summary>
    ''' Captions, tooltip and name come from the resource table, while the bitmap and cursor come
    ''' from embedded image resources.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        MyBase.m_category = ResourceStrings.GetString(71) 'localize text
        MyBase.m_caption = ResourceStrings.GetString(58321) 'localize text
        MyBase.m_message = ResourceStrings.GetString(58364)  'localize text
        MyBase.m_toolTip = ResourceStrings.GetString(58409)  'localize text
        MyBase.m_name = ResourceStrings.GetString(58567)   'unique id, non-localized
        MyBase.m_helpID = 1100
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.fillet_all
        ' If the embedded cursor bytes cannot be read as a cursor, the tool keeps the base class's
        ' default cursor.
        Try
            Dim stream As New System.IO.MemoryStream(ImageResources.sel_new1)
            MyBase.m_cursor = New System.Windows.Forms.Cursor(stream)
        Catch ex As Exception
            'failure to load cursor is non-fatal
        End Try
    End Sub

    ''' <summary>
    ''' The editor is looked up only when the hook is an ArcMap application, and assigning it to the
    ''' WithEvents field subscribes the start and stop editing handlers.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then

                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = hook
                    m_Editor = EditorAccess.GetEditor()
                    m_pEditorEvents = m_Editor

                    ' When no edit session is active at creation time, m_Enabled keeps its default
                    ' of False until OnStartEditing recalculates it.
                    If m_Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                        m_Enabled = GeoHelper.CheckEnabled(ResourceStrings.GetString(3078))
                    End If

                    MyBase.m_enabled = m_Enabled
                Else
                    MyBase.m_enabled = False

                End If

            End If
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(71)) 'localize text
        End Try
    End Sub

    ''' <summary>
    ''' Reports the field that the editor event handlers update, rather than the base class flag set
    ''' once in OnCreate.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_Enabled
        End Get
    End Property

#Region "Document Events"

    ''' <summary>
    ''' Recalculates enablement whenever an edit session begins, and falls back to disabled if the
    ''' check throws.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Try
            m_Enabled = GeoHelper.CheckEnabled(ResourceStrings.GetString(4537))
        Catch
            m_Enabled = False
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546))
        End Try
    End Sub

    ''' <summary>
    ''' If the check throws here, m_Enabled keeps its previous value and only a message is shown.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        Try
            m_Enabled = GeoHelper.CheckEnabled(ResourceStrings.GetString(4537))
        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629))
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Listens to the focus map subscribed in OnClick. When m_Event holds the marker value, it
    ''' refreshes the view once and then changes m_Event, so the next AfterDraw does not refresh
    ''' again.
    ''' </summary>
    Private Sub m_pActiveViewEvents_AfterDraw(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal ViewDrawPhase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            If m_Event = ResourceStrings.GetString(94) Then 'localize text
                m_pActiveView.Refresh()
                m_Event = ResourceStrings.GetString(101) 'localize text
            End If
        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698)) 'localize text
        End Try
    End Sub


    ''' <summary>
    ''' Caches the focus map's view, display transformation and screen display, and subscribes to
    ''' its draw events. OnKeyUp converts pointer positions through this cached transformation.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pApp As IApplication = MapSession.MxApplication


        Dim pMxDoc As IMxDocument = pApp.Document
        m_pActiveView = pMxDoc.FocusMap
        m_DisplayTransformation = m_pActiveView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = pMxDoc.FocusMap
        m_pScreenDisplay = m_pActiveView.ScreenDisplay
    End Sub

    ''' <summary>
    ''' When S is released, prompts for a fillet distance seeded with the stored value. The prompt
    ''' is given a small envelope around the last pointer position from OnMouseMove. If OnClick has
    ''' not run yet, the transformation is Nothing and the resulting error is reported in a message
    ''' box.
    ''' </summary>
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

        Dim sdr As New NumericInputForm

        Try
            Dim p_ir As ESRI.ArcGIS.Geometry.IPoint
            p_ir = m_DisplayTransformation.ToMapPoint(m_x, m_y)
            Dim pmapEnv As IEnvelope = p_ir.Envelope
            Dim pdist As Double
            ' Expanding by a ratio of 1.1 scales the envelope about its centre rather than adding
            ' a fixed margin.
            pmapEnv.Expand(1.1, 1.1, True)
            If keyCode = Keys.S Then

                pdist = SettingsAccessor.Settings.Fillet
                pdist = sdr.getModalResult(ResourceStrings.GetString(58170), CStr(pdist), ResourceStrings.GetString(6825), False, pmapEnv)

                ' A reply of zero or less is discarded, so the saved setting always stays positive
                ' once set. For example, entering 0 leaves a stored 2.5 unchanged.
                If pdist > 0 Then
                    SettingsAccessor.Settings.Fillet = pdist
                    SettingsAccessor.Settings.Save()
                End If


            End If
        Catch
            MsgBox(Err.Description & ResourceStrings.GetString(106))
        End Try
    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    ''' <summary>
    ''' Performs the fillet on the one feature of the editor's current layer found under the click.
    ''' Each early exit happens before an edit operation starts, so nothing needs to be aborted
    ''' then.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = Nothing
        Dim pMap As ESRI.ArcGIS.Carto.IMap = Nothing
        Dim m_pEditLayers As ESRI.ArcGIS.Editor.IEditLayers = Nothing
        Dim pCurrentLayer As IFeatureLayer
        Dim pFeatureCls As IFeatureClass = Nothing
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pFeature As IFeature
        Dim did, chamferDone As Boolean
        Dim pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pClickPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView
        Dim pEnvelope As IEnvelope
        Dim pGeomDS As IGeoDataset
        Dim pCopySR As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pInvArea As ESRI.ArcGIS.Geodatabase.IInvalidArea
        Dim pEditor As IEditor
        Dim pMouseCursor As IMouseCursor
        Dim aMxApp As IApplication
        Dim pRubberBand As IRubberBand
        Dim distance As Double
        Dim opStarted As Boolean = False
        Try
            ' Creates the shared runner object on first use and reuses it for later clicks.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If
            pEditor = EditorAccess.GetEditor()
            m_Bool = True 'so that edited feature has hi-lighted symbols 

            aMxApp = MapSession.MxApplication
            pMxDoc = aMxApp.Document
            pMap = pMxDoc.FocusMap
            pSpatialRef = pMap.SpatialReference
            pActiveView = pMap
            m_pEditLayers = m_Editor

            distance = SettingsAccessor.Settings.Fillet

            ' Stops before any search when no positive distance has been saved, for example before
            ' the S key prompt has ever been accepted.
            If distance <= 0 Then
                MsgBox(ResourceStrings.GetString(58201), , ResourceStrings.GetString(71))
                Exit Sub
            End If

            ' The click is converted to map units and widened by the document's search tolerance,
            ' so nearby clicks still hit a feature.
            pClickPoint = pActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            pEnvelope = pClickPoint.Envelope
            pEnvelope.Expand(pMxDoc.SearchTolerance, pMxDoc.SearchTolerance, False)
            m_pEditLayers = m_Editor
            pCurrentLayer = m_pEditLayers.CurrentLayer
            pFeatureCls = pCurrentLayer.FeatureClass
            pGeomDS = pFeatureCls
            pCopySR = pGeomDS.SpatialReference

            ' The envelope is tagged with the map's spatial reference and projected into the
            ' feature class's own reference, so the spatial query compares matching coordinates.
            pEnvelope.SpatialReference = pSpatialRef
            pEnvelope.Project(pCopySR)

            Dim row_count As Integer
            row_count = GeoHelper.CountFeatures(pEnvelope, pFeatureCls, pCopySR, ResourceStrings.GetString(266)) 'always look at currently active featur layer 

            ' Exactly one match is required. Clicking empty space (0 matches) or an area where
            ' features overlap (2 or more) only beeps.
            If row_count <> 1 Then
                Beep()
                Exit Sub
            End If
            pClickPoint.SpatialReference = pSpatialRef
            pClickPoint.Project(pCopySR)

            pInvArea = New ESRI.ArcGIS.Carto.InvalidArea
            pInvArea.Display = m_Editor.Display
            did = SettingsAccessor.Settings.AddressOver


            ' The cursor is opened with the same envelope and filter string as the count, so it
            ' should return the feature that was just counted.
            pFeatureCursor = GeoHelper.getFeatureCursor(pEnvelope, pFeatureCls, pCopySR, ResourceStrings.GetString(266), ResourceStrings.GetString(287))

            '' This loop style assumes only a single row can be selected - use 'Do While' loop style for multirow

            pFeature = pFeatureCursor.NextFeature

            If pFeature Is Nothing Then
                Beep()
                Exit Sub
            End If

            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
            pMouseCursor.SetCursor(2)  'busy cursor


            ' StartOperation and StopOperation bracket the runner call and the redraw so that they
            ' form one undo step. opStarted records whether the catch block must abort.
            m_Editor.StartOperation()
            opStarted = True
            chamferDone = MapSession.GenFunRunner.ET_ChamferAllRun(pFeatureCursor, pFeatureCls, pFeature, pInvArea, distance, True, CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.AppRef))
            ' Invalidates every screen cache so that all changed areas collected by the runner are
            ' redrawn.
            pInvArea.Invalidate(CShort(esriScreenCache.esriAllScreenCaches))
            m_Editor.StopOperation(ResourceStrings.GetString(58294))
            opStarted = False

            'refresh attribute table display if it is open
            TableRefresher.ET_RefreshTable(pCurrentLayer)

        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4765))
            ' Rolls back partial edits only when the failure happened after StartOperation and
            ' before StopOperation completed.
            If opStarted Then
                m_Editor.AbortOperation()
            End If
        Finally
            ' Releases the document, map and feature cursor through the helper, and drops the
            ' other references so that they are not held between clicks.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)

            MapHelpers.ETReleaseObject(pFeatureCursor)
            pEditor = Nothing
            pActiveView = Nothing
            pEnvelope = Nothing
            pRubberBand = Nothing
            m_pEditLayers = Nothing
            pCurrentLayer = Nothing
            pFeatureCls = Nothing
            pCopySR = Nothing
            pInvArea = Nothing
            pMouseCursor = Nothing
            pGeomDS = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Records the last pointer position so that OnKeyUp can place its prompt envelope where the
    ''' mouse is.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            m_x = X
            m_y = Y

        Catch ex As System.Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4808))
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

End Class
End Namespace
