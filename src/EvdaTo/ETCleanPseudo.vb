' Lets the user drag a rectangle on the map during an edit session and passes the current edit
' layer's features inside it to a runtime routine that removes pseudo nodes. The work is wrapped
' in one editor operation, which is aborted if anything fails. Editor events re-run a license
' check into m_toolEnabled, and Enabled reports that flag. OnClick caches the active view and
' display transformation that OnKeyUp needs, and OnMouseMove records the pointer position that
' OnKeyUp converts to map units. Pressing S picks the attribute field kept in settings, which
' OnMouseDown turns into the field index passed to removal.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports System.Runtime.InteropServices
Imports Support

Namespace EvdaTo
    ''' <summary>
    ''' The area select tool used for getting an envelope from the map and removing pseudo nodes of the features within it
    ''' </summary>
    <ComClass(ETCleanPseudo.ClassId, ETCleanPseudo.InterfaceId, ETCleanPseudo.EventsId), _
     ProgId("RenveTia10.ETCleanPseudo")> _
    Public NotInheritable Class ETCleanPseudo
        Inherits BaseTool

#Region "COM GUIDs"
        ''' <summary>
        ''' These identifiers feed the ComClass attribute on the class, so COM exposes the class,
        ''' its interface and its events under these fixed values.
        ''' </summary>
        Public Const ClassId As String = "2aee5189-65fd-4a9f-9714-2a53e4cdd286"
        Public Const InterfaceId As String = "ffb6ea78-29cb-4a21-ac13-ff433ffc3aeb"
        Public Const EventsId As String = "a2ebcf60-cec4-4cf7-9bef-bb4334369f8a"
#End Region

        ' store a reference to the editor
        Private m_pEditor As IEditor

        ' variables for event handling
        Private WithEvents m_pEditorEvents As Editor
        ''' <summary>
        ''' Assigned only in OnClick, so the AfterDraw handler receives nothing until the tool has
        ''' been clicked at least once.
        ''' </summary>
        Private WithEvents m_pActiveViewEvents As Map

        ' A flag to keep track of the tool's enable state
        Private m_toolEnabled As Boolean

        ' used to decide when map is to be refreshed
        Private m_refreshState As String

        ' Declare some environment specific variables
        Private m_pActiveView As IActiveView  ' the current view (DataView or Layout view)
        ''' <summary>
        ''' Cached by OnClick and used by OnKeyUp to turn pixel positions into map coordinates;
        ''' OnKeyUp fails into its Catch if OnClick has not run yet.
        ''' </summary>
        Private m_pDisplayTransformation As IDisplayTransformation ' used for getting screen units
        Private m_pScreenDisplay As IScreenDisplay
        ''' <summary>
        ''' The last pointer position in screen pixels, written by OnMouseMove and read by OnKeyUp.
        ''' </summary>
        Private m_mouseX, m_mouseY As Integer
        ''' <summary>
        ''' True while OnMouseDown waits for the rubber band, and reset both after tracking and on
        ''' the early return when no edit session is active.
        ''' </summary>
        Private m_isTracking As Boolean

        ''' <summary>
        ''' Fills the BaseTool caption, tooltip and other display fields from resource strings, then
        ''' builds the cursor from embedded image bytes.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            m_category = ResourceStrings.GetString(71)
            m_caption = ResourceStrings.GetString(33092)
            m_message = ResourceStrings.GetString(34035)
            m_toolTip = ResourceStrings.GetString(34215)
            m_name = ResourceStrings.GetString(34509) 'unique id, non-localizable
            m_helpID = 1008
            m_helpFile = MapSession.HelpFilePath
            m_bitmap = ImageResources.removePseudo
            Try
                Dim m_Stream As New System.IO.MemoryStream(ImageResources.Select_Rect_ET)
                Me.m_cursor = New System.Windows.Forms.Cursor(m_Stream)
            Catch ex As Exception
                'cursor will be default, i.e. no exception
            End Try
        End Sub

#Region "COM Registration Function(s)"
        ''' <summary>
        ''' Called during COM registration; it forwards to the helper that adds the tool under a key
        ''' built from its GUID.
        ''' </summary>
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
            ' The same format string and GUID are used here and in unregistration, so both address
            ' the same key.
            Dim sID As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
            MxCommands.Register(sID)
        End Sub

        Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
            Dim sID As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
            MxCommands.Unregister(sID)
        End Sub

#End Region

        ''' <summary>
        ''' Acts only on an IMxApplication hook: it stores the application, obtains the editor and
        ''' subscribes to its events. A Nothing hook leaves the tool untouched.
        ''' </summary>
        Public Overrides Sub OnCreate(ByVal hook As Object)
            Try
                If Not hook Is Nothing Then
                    If TypeOf hook Is IMxApplication Then
                        ' Set the hook
                        MapSession.MxApplication = CType(hook, IMxApplication)

                        '// Get handles to the ArcMap application and its editor engine
                        m_pEditor = EditorAccess.GetEditor()
                        ' Assigning the WithEvents field is what attaches CheckLicense and the
                        ' selection handler to the editor.
                        m_pEditorEvents = CType(m_pEditor, Editor)

                        ' m_toolEnabled is still False at creation, so the tool starts disabled
                        ' until an editor event runs the license check.
                        m_enabled = m_toolEnabled
                    Else
                        m_enabled = False
                    End If
                End If

            Catch
                MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(71))
            End Try
        End Sub

        ''' <summary>
        ''' Reads m_toolEnabled rather than m_enabled, so it reflects the most recent license check
        ''' made by the editor events.
        ''' </summary>
        Public Overrides ReadOnly Property Enabled() As Boolean
            Get
                Return m_toolEnabled
            End Get
        End Property

        ''' <summary>
        ''' checkLicense
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub CheckLicense() Handles m_pEditorEvents.OnStartEditing
            ' Runs when an edit session starts. If the check throws, the tool is disabled before
            ' the error is shown.
            Try
                m_toolEnabled = GeoHelper.IsLicensed(ResourceStrings.GetString(3078))
            Catch
                m_toolEnabled = False
                MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546), MsgBoxStyle.OkOnly)
            End Try
        End Sub

        ''' <summary>
        ''' checkLicense
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub m_pEditorEvents_OnSelectionChanged() Handles m_pEditorEvents.OnSelectionChanged
            ' The same check repeated on each selection change; unlike CheckLicense, a failure
            ' here keeps m_toolEnabled at its previous value.
            Try
                m_toolEnabled = GeoHelper.IsLicensed(ResourceStrings.GetString(3078))
            Catch
                MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629), MsgBoxStyle.OkOnly)
            End Try
        End Sub

        Private Sub m_pActiveViewEvents_AfterDraw(ByVal Display As IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
            Try
                ' Refreshes only when the state equals the first resource value, then switches it
                ' to another value so later AfterDraw events do not refresh again.
                If m_refreshState = ResourceStrings.GetString(94) Then
                    m_pActiveView.Refresh()
                    m_refreshState = ResourceStrings.GetString(101)
                End If


            Catch
                MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698), MsgBoxStyle.OkOnly)
            End Try
        End Sub


        ''' <summary>
        ''' Caches the focus map as the active view, along with its display objects, and subscribes
        ''' to its draw events; each click reads the focus map again.
        ''' </summary>
        Public Overrides Sub OnClick()
            Dim pApp As IApplication
            Dim pDoc As IMxDocument

            pApp = MapSession.MxApplication
            pDoc = pApp.Document
            m_pActiveView = pDoc.FocusMap
            m_pDisplayTransformation = m_pActiveView.ScreenDisplay.DisplayTransformation
            m_pActiveViewEvents = pDoc.FocusMap

            m_pScreenDisplay = m_pActiveView.ScreenDisplay

        End Sub

        Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
            ' A new dialog is created on every key release, even though only the S key uses it.
            Dim pSpRefClass As ChoiceDialog
            pSpRefClass = New ChoiceDialog
            Try
                'Convert pixel extent back to map units
                Dim point As IPoint
                ' The point is converted on every key release, so a failure here reaches the Catch
                ' for any key.
                point = m_pDisplayTransformation.ToMapPoint(m_mouseX, m_mouseY)
                Dim m_pEnvelope As IEnvelope
                m_pEnvelope = point.Envelope
                ' The envelope built around the pointer position is handed to the dialog as its
                ' map location.
                m_pEnvelope.Expand(1.1, 1.1, True)
                Dim myString As String
                Dim myNewString As String
                If keyCode = Keys.S Then    ' 'S'
                    myString = SettingsAccessor.Settings.PseudoField
                    myNewString = pSpRefClass.getModalResult(ResourceStrings.GetString(33926), ResourceStrings.GetString(33963), myString, m_pEnvelope)
                    ' An empty answer stores the default resource value, which OnMouseDown maps to
                    ' field index -1.
                    If Len(myNewString) > 0 Then
                        SettingsAccessor.Settings.PseudoField = myNewString
                    Else
                        SettingsAccessor.Settings.PseudoField = ResourceStrings.GetString(20554)
                    End If
                    ' Persists the choice so later mouse-down passes and sessions read the same
                    ' field.
                    SettingsAccessor.Settings.Save()
                End If
            Catch
                MsgBox(Err.Description & ResourceStrings.GetString(106), MsgBoxStyle.OkOnly)
            End Try
        End Sub

        ''' <summary>
        ''' Left empty; key handling happens on release in OnKeyUp.
        ''' </summary>
        Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
        End Sub

        ''' <summary>
        ''' Tracks a rectangle and counts and fetches the current edit layer's features inside it.
        ''' It then calls the pseudo-node removal inside one editor operation and refreshes the
        ''' layer's table afterwards.
        ''' </summary>
        Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
            Dim pEnvelope As IEnvelope
            Dim pFeatures As IFeatureCursor = Nothing
            Dim pActiveView As IActiveView
            Dim numFeatures As Integer
            Dim pEditLayers As IEditLayers
            Dim pFeatureType As IFeatureLayer
            Dim ok As Boolean
            Dim opStarted As Boolean = False
            Dim pFeatureClass As IFeatureClass
            Dim pMouseCursor As IMouseCursor

            Dim pEditor As IEditor
            Dim pApp As IApplication
            ' pDoc and pMap start as Nothing so the Finally block can hand them on even after an
            ' early return.
            Dim pDoc As IMxDocument = Nothing
            Dim pMap As IMap = Nothing
            Dim pRubberEnvelope As IRubberBand
            Dim pGeoDataset As IGeoDataset
            Dim pSpatialReference As ISpatialReference
            Dim pSelectionFeedback As ESRI.ArcGIS.Geodatabase.IInvalidArea
            Try
                ' The runner is created lazily once and kept in MapSession, so later mouse-downs
                ' reuse it.
                If MapSession.GenFunRunner Is Nothing Then
                    MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
                End If
                pEditor = EditorAccess.GetEditor()

                Dim ret As Boolean

                m_isTracking = True
                ' Without an active edit session the click ends quietly, with no message.
                ok = MapHelpers.IsEditSessionActive(pEditor)
                If Not ok Then
                    m_isTracking = False
                    Return
                End If

                'Create an envelope by tracking the mouse
                pApp = MapSession.MxApplication
                pDoc = pApp.Document
                pMap = pDoc.FocusMap
                pActiveView = pMap
                pEditLayers = pEditor
                pRubberEnvelope = New RubberEnvelope

                ' Blocks while the user drags; when it yields Nothing, no query or edit is made.
                pEnvelope = pRubberEnvelope.TrackNew(pDoc.ActiveView.ScreenDisplay, Nothing)
                m_isTracking = False

                If pEnvelope Is Nothing Then Return

                'Select features within the envelope using the currently selected field
                pFeatureType = pEditLayers.CurrentLayer
                pFeatureClass = pFeatureType.FeatureClass

                pGeoDataset = pFeatureClass
                pSpatialReference = pGeoDataset.SpatialReference

                'select features within the envelope
                pEnvelope.SpatialReference = pMap.SpatialReference
                pEnvelope.Project(pSpatialReference)
                numFeatures = GeoHelper.CountFeatures(pEnvelope, pFeatureClass, pSpatialReference, ResourceStrings.GetString(266))
                ' A count of zero or less leaves before any edit operation is started; the Finally
                ' block still runs.
                If numFeatures <= 0 Then
                    Exit Sub
                End If


                Dim pArea As IArea
                pArea = pEnvelope

                'create the selection buffers
                pSelectionFeedback = New InvalidArea
                pSelectionFeedback.Display = pEditor.Display

                ' Uses the same envelope, spatial reference and first resource string as
                ' CountFeatures, so numFeatures describes this cursor's query.
                pFeatures = GeoHelper.SearchFeatures(pEnvelope, pFeatureClass, pSpatialReference, ResourceStrings.GetString(266), ResourceStrings.GetString(474))

                Dim fNam As String

                fNam = SettingsAccessor.Settings.PseudoField


                Dim fNum As Integer

                ' The default value means no field, giving -1. FindField also returns -1 for a
                ' name the class does not have, so an unknown field behaves like the default.
                If fNam = ResourceStrings.GetString(20554) Then
                    fNum = -1
                Else
                    fNum = pFeatureClass.FindField(fNam)
                End If


                'define a mouse pointer
                pMouseCursor = New MouseCursor
                pMouseCursor.SetCursor(2)

                'remove the pseudo nodes
                pEditor.StartOperation()
                ' opStarted is true only between StartOperation and StopOperation, so the Catch
                ' aborts only an operation that is still open.
                opStarted = True
                ret = MapSession.GenFunRunner.ET_RemovePseudo(pFeatureType, pFeatures, fNum, numFeatures, pSelectionFeedback, pEnvelope, CType(MapSession.MxApplication, AppRef))
                ' Invalidating all screen caches means every area touched during removal is
                ' redrawn.
                pSelectionFeedback.Invalidate(esriScreenCache.esriAllScreenCaches)
                ' Closing the operation with a resource label lets the whole removal be undone as
                ' a single step.
                pEditor.StopOperation(ResourceStrings.GetString(34006))
                opStarted = False
                'Refresh the target table
                TableRefresher.ET_RefreshTable(pFeatureType)

            Catch
                ' Aborting rolls back the partial edits made by the removal call before the error
                ' is shown.
                If opStarted Then
                    opStarted = False
                    pEditor.AbortOperation()
                End If
                MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(1275), MsgBoxStyle.OkOnly)
            Finally
                ' release the pointers
                MapHelpers.ETReleaseObject(pDoc)
                MapHelpers.ETReleaseObject(pMap)
                MapHelpers.ETReleaseObject(pFeatures)
                pEditor = Nothing
                pActiveView = Nothing
                pEnvelope = Nothing
                pRubberEnvelope = Nothing
                pEditLayers = Nothing
                pFeatureType = Nothing
                pFeatureClass = Nothing
                pSpatialReference = Nothing
                pSelectionFeedback = Nothing
                pMouseCursor = Nothing
                pGeoDataset = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Only records the pointer position for OnKeyUp; nothing is drawn here.
        ''' </summary>
        Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)


            Try
                ' store the mouse position
                m_mouseX = X
                m_mouseY = Y

            Catch ex As Exception
                MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4808), MsgBoxStyle.OkOnly)

            End Try

        End Sub

        ''' <summary>
        ''' Left empty because TrackNew in OnMouseDown handles the whole drag until the button is
        ''' released.
        ''' </summary>
        Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        End Sub
    End Class
End Namespace
