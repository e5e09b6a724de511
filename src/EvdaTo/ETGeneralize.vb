' Implements an ArcMap editing tool that generalizes the features of the current edit layer that
' lie inside a rectangle the user drags on the map. The editor's start-editing and task-change
' events recompute the Enabled state. OnClick caches the focus map's view and display
' transformation, which OnKeyUp later uses to place the tolerance prompt at the pointer.
' OnMouseDown does the work: it tracks the rectangle, reads or prompts for the tolerance, projects
' the rectangle into the layer's spatial reference, and hands a feature cursor to the shared
' runner inside one editor operation.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports GenFunRuntime

Namespace EvdaTo
''' <summary>
''' Exposed to COM under fixed GUIDs and a ProgId so that ArcMap can create the tool from its
''' registry entry.
''' </summary>
<ComClass(ETGeneralize.ClassId, ETGeneralize.InterfaceId, ETGeneralize.EventsId), ProgId("RenveTia10.ETGeneralize")> _
Public NotInheritable Class ETGeneralize
    Inherits BaseTool

#Region "COM GUIDs"
    Public Const ClassId As String = "9d33e84c-adef-459b-9938-1949b21a7636"
    Public Const InterfaceId As String = "f8b9f623-74c6-4513-9039-fe3167577700"
    Public Const EventsId As String = "45e4cfd4-c59d-4a6d-903d-c211ac284bdc"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called by COM registration; it adds the class to ArcMap's command category so the tool can
    ''' be found in customize lists.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        getRegKeyString(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        getUnRegKeyString(registerType)
    End Sub

    ''' <summary>
    ''' Builds the registry key by inserting the type's GUID into a format string from the resource
    ''' table, then registers it under the MxCommands category.
    ''' </summary>
    Private Shared Sub getRegKeyString(ByVal o As System.Type)
        Dim sKey As String = String.Format(Support.ResourceStrings.GetString(1), o.GUID)

        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(sKey)
    End Sub

    ''' <summary>
    ''' Uses the same key format as getRegKeyString so that unregistration removes exactly the key
    ''' that was added.
    ''' </summary>
    Private Shared Sub getUnRegKeyString(ByVal o As System.Type)
        Dim sKey As String = String.Format(Support.ResourceStrings.GetString(1), o.GUID)

        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(sKey)
    End Sub
#End Region
    ''' <summary>
    ''' The editor reference is taken in OnCreate; m_pEditorEvents is the same object cast to the
    ''' event class, so that the Handles clauses below receive its events.
    ''' </summary>
    Private m_pEditor As IEditor
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    ''' <summary>
    ''' Assigned in OnClick to the focus map, which connects AfterDraw to that map's drawing events.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map
    ''' <summary>
    ''' Category, caption, message, tooltip and name all come from the resource string table, so
    ''' changing the text there changes what ArcMap shows.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        MyBase.m_category = Support.ResourceStrings.GetString(71)
        MyBase.m_caption = Support.ResourceStrings.GetString(14120)
        MyBase.m_message = Support.ResourceStrings.GetString(42979)
        MyBase.m_toolTip = Support.ResourceStrings.GetString(43155)
        MyBase.m_name = Support.ResourceStrings.GetString(43435)
        MyBase.m_helpID = 1010
        MyBase.m_helpFile = Support.MapSession.HelpFilePath
        MyBase.m_bitmap = Support.ImageResources.generalize7

        ' The cursor is built from embedded image bytes; if construction throws, the exception is
        ' swallowed and m_cursor keeps its prior value.
        Try
            Dim ms1 As New System.IO.MemoryStream((Support.ImageResources.Select_Rect_ET))
            m_cursor = New System.Windows.Forms.Cursor(CType(ms1, System.IO.Stream))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' ArcMap passes the application as the hook. Only an IMxApplication hook stores the session
    ''' application and wires the editor events.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not (hook Is Nothing) Then
                If TypeOf hook Is IMxApplication Then
                    Support.MapSession.MxApplication = CType(hook, IMxApplication)
                    m_pEditor = Support.EditorAccess.GetEditor()
                    m_pEditorEvents = CType(m_pEditor, ESRI.ArcGIS.Editor.Editor)
                    ' The enabled check runs only if an edit session is already open; otherwise
                    ' m_enabled keeps its current value until OnStartEditing fires.
                    If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                        m_enabled = Support.GeoHelper.CheckEnabled(Support.ResourceStrings.GetString(3078))
                    End If
                    MyBase.m_enabled = m_enabled

                    Return
                End If

                ' A hook of any other type leaves the tool disabled; a Nothing hook changes
                ' nothing.
                MyBase.m_enabled = False
            End If


        Catch ex As Exception
            Dim msg As MsgBoxResult = MsgBox(Err.Description, vbOKOnly, Support.ResourceStrings.GetString(71))
        End Try
    End Sub


    ''' <summary>
    ''' Returns the flag cached by the editor event handlers rather than recomputing it on each
    ''' query.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_enabled
        End Get
    End Property
    ''' <summary>
    ''' Runs when an edit session starts. On any error the tool is disabled and the error number,
    ''' description and source are shown.
    ''' </summary>
    Private Sub GetEnableState() Handles m_pEditorEvents.OnStartEditing
        Try
            m_enabled = Support.GeoHelper.CheckEnabled(Support.ResourceStrings.GetString(3078))

        Catch ex As Exception
            m_enabled = False
            Dim Message1 As String = Support.ResourceStrings.GetString(339) & Err.Number & Support.ResourceStrings.GetString(352) & Err.Description & Support.ResourceStrings.GetString(357) & Err.Source & Support.ResourceStrings.GetString(4546)
            Dim msg As MsgBoxResult = MsgBox(Message1, vbOKOnly)
        End Try
        Return
    End Sub
    ''' <summary>
    ''' Re-evaluates the enabled state when the current edit task changes, using the same check as
    ''' OnStartEditing.
    ''' </summary>
    Private Sub m_pEditor_EditTask() Handles m_pEditorEvents.OnCurrentTaskChanged
        Try
            m_enabled = Support.GeoHelper.CheckEnabled(Support.ResourceStrings.GetString(3078))


        Catch ex As Exception
            Dim Message1 As String = Support.ResourceStrings.GetString(339) & Err.Number & Support.ResourceStrings.GetString(352) & Err.Description & Support.ResourceStrings.GetString(357) & Err.Source & Support.ResourceStrings.GetString(4629)
            MsgBox(Message1)
        End Try

        Return
    End Sub

    ''' <summary>
    ''' Compared and reset only in AfterDraw; pActiveView, pDispTran and pScreenDisplay are filled
    ''' by OnClick.
    ''' </summary>
    Private StrToDistFlag As String
    Private pActiveView As IActiveView
    Private pDispTran As IDisplayTransformation
    Private pScreenDisplay As IScreenDisplay

    ''' <summary>
    ''' When the flag equals the first resource value, the view is refreshed once and the flag is
    ''' switched to a second value, so the refresh is not repeated on the next draw.
    ''' </summary>
    Private Sub m_pActiveViewEvents_AfterDraw(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try

            If StrToDistFlag = Support.ResourceStrings.GetString(94) Then
                pActiveView.Refresh()
                StrToDistFlag = Support.ResourceStrings.GetString(101)
            End If
        Catch ex As Exception
            Dim msg As MsgBoxResult = MsgBox(Support.ResourceStrings.GetString(339) & Err.Number & Support.ResourceStrings.GetString(352) & Err.Description & Support.ResourceStrings.GetString(357) & Err.Source & Support.ResourceStrings.GetString(4698))
        End Try
    End Sub

    ''' <summary>
    ''' Caches the focus map's view and display transformation for later pointer-to-map conversion
    ''' and subscribes to the map's draw events.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim m_Application As IApplication
        Dim m_Document As IMxDocument


        m_Application = CType(Support.MapSession.MxApplication, IApplication)
        m_Document = CType(m_Application.Document, IMxDocument)
        pActiveView = CType(m_Document.FocusMap, IActiveView)
        pDispTran = pActiveView.ScreenDisplay.DisplayTransformation

        'set the events of the Map and activeView
        Me.m_pActiveViewEvents = CType(m_Document.FocusMap, Map)
        Me.pScreenDisplay = pActiveView.ScreenDisplay
    End Sub

    ''' <summary>
    ''' Despite the names, these hold the last pointer X and Y screen pixels recorded by
    ''' OnMouseMove.
    ''' </summary>
    Private mOffDistStart As Integer
    Private mOffDistEnd As Integer
    ''' <summary>
    ''' Set True only while the rubber-band rectangle is being tracked in OnMouseDown.
    ''' </summary>
    Private m_macro_flag As Boolean

    ''' <summary>
    ''' Pressing S lets the user change the stored generalization tolerance without running the
    ''' tool.
    ''' </summary>
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim OffDist As Double
        Dim m As New Support.NumericInputForm
        Try

            ' Converts the last pointer pixel position into map units; this depends on pDispTran
            ' from OnClick, and before OnClick runs the call throws and the Catch reports it.
            Dim pPoint As IPoint = pDispTran.ToMapPoint(mOffDistStart, mOffDistEnd)

            ' The point's envelope, expanded by a ratio of 1.1 around its center, is passed to the
            ' input form as its location context.
            Dim pEnvelope As IEnvelope = pPoint.Envelope
            pEnvelope.Expand(1.1, 1.1, True)

            If keyCode = Keys.S Then
                OffDist = Support.SettingsAccessor.Settings.GenTol

                OffDist = m.getModalResult(Support.ResourceStrings.GetString(14074), CStr(OffDist), Support.ResourceStrings.GetString(6825), False, pEnvelope)
                ' Zero or negative input leaves the saved tolerance unchanged; a positive value is
                ' stored and persisted at once.
                If OffDist > 0 Then
                    Support.SettingsAccessor.Settings.GenTol = OffDist
                    Support.SettingsAccessor.Settings.Save()
                End If
            End If

        Catch
            Dim msg As MsgBoxResult = MsgBox(Err.Description & Support.ResourceStrings.GetString(106))
        End Try
    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    ''' <summary>
    ''' One drag runs one generalization. Every early Exit Sub before StartOperation leaves the data
    ''' untouched, and the Finally block still releases the references.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim m_pEditor As IEditor
        Dim m_pApp As IApplication
        Dim m_pDoc As IMxDocument = Nothing

        Dim m_pMap As IMap = Nothing

        Dim invalidArea As IInvalidArea

        Dim m_pActiveView As IActiveView

        Dim rb As IRubberBand

        Dim pEditLayers As IEditLayers
        Dim inputFeatLyr As IFeatureLayer

        Dim m_pFeatureClass As IFeatureClass
        Dim m_pFeatureCursor As IFeatureCursor = Nothing

        Dim m_pGeoDataset As IGeoDataset


        Dim pSpatialReference As ISpatialReference
        Dim m_pGeometry As IEnvelope
        Dim pArea As IArea
        Dim pSpatialReferenceNull As ISpatialReference

        Dim m As New Support.NumericInputForm

        Dim OffDist As Double

        Dim CurrentFeat As Integer

        Dim ReplaceFlag As Boolean

        Dim bSnap As Boolean

        Dim macro_flag As Boolean

        Dim pMouseCursor As IMouseCursor

        Dim opStarted As Boolean = False


        Try
            ' The runner is created lazily and then shared across the session.
            If Support.MapSession.GenFunRunner Is Nothing Then Support.MapSession.GenFunRunner = New TGTEGenFunRun
            m_pEditor = Support.EditorAccess.GetEditor()

            m_macro_flag = True
            macro_flag = Support.MapHelpers.CheckEditTask(m_pEditor)
            m_pApp = CType(Support.MapSession.MxApplication, IApplication)

            m_pDoc = CType(m_pApp.Document, IMxDocument)
            m_pMap = m_pDoc.FocusMap

            pSpatialReference = CType(m_pMap.SpatialReference, ISpatialReference)

            m_pActiveView = CType(m_pMap, IActiveView)

            pEditLayers = CType(m_pEditor, IEditLayers)


            rb = New RubberEnvelope
            ' Blocks until the user finishes or cancels the drag and returns the rectangle in the
            ' map's coordinates; a cancel yields Nothing.
            m_pGeometry = CType(rb.TrackNew(m_pDoc.ActiveView.ScreenDisplay, Nothing), IEnvelope)

            m_macro_flag = False
            If m_pGeometry Is Nothing Then
                Exit Sub
            End If

            ' Always works on the editor's current target layer, not on whatever layer is selected
            ' in the table of contents.
            inputFeatLyr = pEditLayers.CurrentLayer

            m_pFeatureClass = inputFeatLyr.FeatureClass


            OffDist = Support.SettingsAccessor.Settings.GenTol


            ' When GenParEach is set, the user is asked for the tolerance on every drag, seeded
            ' with the saved value; otherwise the saved value is used silently.
            Dim SmoothParEach As Boolean = Support.SettingsAccessor.Settings.GenParEach
            If SmoothParEach Then
                OffDist = m.getModalResult(Support.ResourceStrings.GetString(14074), CStr(OffDist), Support.ResourceStrings.GetString(6825), False, m_pGeometry)
                ' A non-positive tolerance cancels the run with a message, so the runner never
                ' receives zero or a negative distance.
                If OffDist <= 0 Then
                    Dim msg2 As MsgBoxResult = MsgBox(Support.ResourceStrings.GetString(12453))
                    Exit Sub
                Else
                    Support.SettingsAccessor.Settings.GenTol = OffDist

                    Support.SettingsAccessor.Settings.Save()

                End If

            End If


            m_pGeoDataset = CType(m_pFeatureClass, IGeoDataset)
            ' The layer's spatial reference is the target of the projection below; the map's
            ' reference is kept for the runner as well.
            pSpatialReferenceNull = m_pGeoDataset.SpatialReference

            ' The envelope must carry the map's reference before Project, or the projection has no
            ' source system to convert from.
            m_pGeometry.SpatialReference = pSpatialReference

            'project the geometry object
            m_pGeometry.Project(pSpatialReferenceNull)

            ' The count, filtered by a spatial relation code from the resource table, is checked
            ' first so that an empty selection ends the run before an edit operation is opened.
            CurrentFeat = Support.GeoHelper.CountFeatures(m_pGeometry, m_pFeatureClass, pSpatialReferenceNull, Support.ResourceStrings.GetString(266))
            If CurrentFeat <= 0 Then
                Exit Sub
            End If

            pArea = CType(m_pGeometry, IArea)

            invalidArea = New InvalidArea
            invalidArea.Display = m_pEditor.Display


            If Shift = 1 Then
                ReplaceFlag = True
            Else
                ReplaceFlag = False
            End If

            ' The cursor uses the same rectangle, spatial reference and relation code as the
            ' count, so CurrentFeat should match the number of features it returns.
            m_pFeatureCursor = Support.GeoHelper.GetFeatureCursor(m_pGeometry, m_pFeatureClass, pSpatialReferenceNull, Support.ResourceStrings.GetString(266), Support.ResourceStrings.GetString(287))


            ' opStarted records whether an operation is open so that the Catch aborts only when
            ' there is something to abort.
            m_pEditor.StartOperation()
            opStarted = True
            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)

            ' The runner edits the features from the cursor using the tolerance and both spatial
            ' references, adding the changed extents to invalidArea for the redraw that follows.
            bSnap = Support.MapSession.GenFunRunner.ET_Generalize(m_pFeatureCursor, OffDist, pSpatialReferenceNull, pSpatialReference, CurrentFeat, invalidArea, Support.MapSession.MxApplication)
            ' Redraws the accumulated extents in all screen caches in one pass, rather than once
            ' per feature.
            invalidArea.Invalidate(CShort(esriScreenCache.esriAllScreenCaches))

            ' Closing the operation under a resource-named label makes the whole run a single undo
            ' step.
            m_pEditor.StopOperation(Support.ResourceStrings.GetString(14093))
            opStarted = False
            Support.TableRefresher.ET_RefreshTable(inputFeatLyr)
        Catch
            ' Rolls back any partial edits so the layer is not left half generalized after an
            ' error.
            If opStarted Then m_pEditor.AbortOperation()
            Dim Message1 As String = Support.ResourceStrings.GetString(339) & Err.Number & Support.ResourceStrings.GetString(352) & Err.Description & Support.ResourceStrings.GetString(357) & Err.Source & Support.ResourceStrings.GetString(1275)
            Dim msg As MsgBoxResult = MsgBox(Message1)
        Finally
            ' COM objects are released explicitly, so the document, map and cursor do not wait for
            ' garbage collection.
            Support.MapHelpers.ETReleaseObject(m_pDoc)
            Support.MapHelpers.ETReleaseObject(m_pMap)
            Support.MapHelpers.ETReleaseObject(m_pFeatureCursor)

            m_pEditor = Nothing
            m_pActiveView = Nothing
            m_pGeometry = Nothing
            rb = Nothing
            pEditLayers = Nothing
            inputFeatLyr = Nothing
            m_pFeatureClass = Nothing
            pSpatialReferenceNull = Nothing
            invalidArea = Nothing
            pMouseCursor = Nothing
            m_pGeoDataset = Nothing
        End Try
    End Sub

    Private m_enabled As Boolean

    ''' <summary>
    ''' Only records the pointer position; OnKeyUp uses it to locate the tolerance prompt.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            mOffDistStart = X
            mOffDistEnd = Y
        Catch excep As Exception
            Dim Message As String = Support.ResourceStrings.GetString(339) & Err.Number & Support.ResourceStrings.GetString(352) & Err.Description & Support.ResourceStrings.GetString(357) & Err.Source & Support.ResourceStrings.GetString(4808)
            MsgBox(Message)
        End Try
        Return
    End Sub

    ''' <summary>
    ''' Nothing happens on release, because the rubber band in OnMouseDown already tracks the drag
    ''' to its end.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

End Class
End Namespace
