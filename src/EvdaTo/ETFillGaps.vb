' Provides an ArcMap tool that works on features of the editor's current layer inside a rectangle
' the user drags on the map. It is registered as a COM class in the MxCommands category. It
' becomes enabled only after a license check that runs when a new document is created. Clicking
' the tool caches the focus map's view and display transform. Mouse moves then record the pointer
' so that pressing A can open a dialog for the gaps method stored in settings. A mouse press
' tracks a rectangle, counts matching features in it and, if there are any, runs ET_DrawGaps
' inside one editor operation before redrawing and refreshing the layer's table.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports Support
Imports GenFunRuntime

Namespace EvdaTo
''' <summary>
''' The three GUID constants fix this tool's COM class, interface and events identities, and the
''' ProgId names it for COM clients; changing any of them registers a different component.
''' </summary>
<ComClass(ETFillGaps.ClassId, ETFillGaps.InterfaceId, ETFillGaps.EventsId), ProgId("RenveTia10.ETFillGaps")> Public NotInheritable Class ETFillGaps
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
    Public Const ClassId As String = "c84ec29a-edf9-4f95-bc13-8849d6fb22af"
    Public Const InterfaceId As String = "e9cd27d1-3f5b-4a19-b4cc-75893177c66e"
    Public Const EventsId As String = "4f59f6cf-ae24-4cf8-bfb0-fc1f980f243a"
#End Region

    '*******************************
    '* Global Class Variables
    '*******************************
    Dim m_pEditor As IEditor ' IEditor

    ''' <summary>
    ''' Assigned from the editor in OnCreate; as a WithEvents field it can receive editor events.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' Assigned to the focus map in OnClick, which wires the AfterDraw handler below to that map.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map

    ' Local Class Variables
    Private m_IsEnabled As Boolean
    ''' <summary>
    ''' These three are set only in OnClick, so OnKeyUp relies on the tool having been clicked
    ''' before a key is pressed.
    ''' </summary>
    Private m_pActiveView As IActiveView
    Private pDisplayTrans As IDisplayTransformation
    Private pScrnDsp As IScreenDisplay
    ''' <summary>
    ''' Screen pixel coordinates written by OnMouseMove and converted to a map point in OnKeyUp.
    ''' </summary>
    Private miX As Integer                   ' current X mouse position
    Private miY As Integer                   ' current Y mouse position
    ''' <summary>
    ''' True only while the rubber band is being tracked in OnMouseDown.
    ''' </summary>
    Private m_blnStartedSession As Boolean

    ''' <summary>
    ''' All display texts come from ResourceStrings by index; help topic 1019 points into the
    ''' session's help file.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        With Me
            .m_category = ResourceStrings.GetString(71)
            .m_caption = ResourceStrings.GetString(41780)
            .m_message = ResourceStrings.GetString(41926)
            .m_toolTip = ResourceStrings.GetString(42146)
            .m_name = ResourceStrings.GetString(42460)
            .m_helpID = 1019
            .m_helpFile = MapSession.HelpFilePath
            .m_bitmap = ImageResources.fill_gaps2
        End With

        ' The cursor is built from embedded image bytes; if that fails the exception is swallowed
        ' and the tool keeps the default cursor.
        Try
            ' add cursor
            Dim cursorStream As System.IO.MemoryStream = New System.IO.MemoryStream(ImageResources.Select_Rect_ET)
            Me.m_cursor = New System.Windows.Forms.Cursor(cursorStream)
        Catch ex As Exception
            ' do nothing
        End Try

    End Sub

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called by COM registration tools; it delegates to the category registrar so ArcMap can list
    ''' the tool.
    ''' </summary>
    <ComRegisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
  Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    <ComUnregisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Builds the category key by formatting resource string 1 with the class GUID, then adds it to
    ''' the MxCommands category; unregistration uses the same key, so both must format it
    ''' identically.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(sKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(sKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Only an IMxApplication hook stores the application, binds the editor and subscribes to
    ''' NewDocument. Any other non-null hook disables the tool, and a null hook changes nothing.
    ''' Exceptions are shown in a message box rather than rethrown.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            If Not hook Is Nothing Then
                ' map and layer may have changed 
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = CType(hook, IMxApplication)

                    m_pEditor = EditorAccess.GetEditor()
                    Me.m_pEditorEvents = m_pEditor
                    ' Each new document triggers OnSetupComplete, which reruns the license check
                    ' that drives Enabled.
                    AddHandler CType(CType(hook, IApplication).Document, IDocumentEvents_Event).NewDocument, AddressOf OnSetupComplete

                    ' m_IsEnabled is still False here unless a license check has already run.
                    Me.m_enabled = m_IsEnabled

                Else
                    Me.m_enabled = False
                End If

            End If

        Catch ex As Exception
            Dim ResponseBox As MsgBoxResult = MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try
    End Sub

    ''' <summary>
    ''' Reports the license-check result instead of m_enabled, so ArcMap greys the tool out until
    ''' OnSetupComplete succeeds.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_IsEnabled
        End Get
    End Property

    Private Sub OnSetupComplete()
        Try
            ' A failed or throwing check leaves the tool disabled; the catch also shows the error
            ' number, description and source.
            m_IsEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(2053), False, False)

        Catch
            m_IsEnabled = False
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546), , Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Same license check, but on an exception the previous enabled state is kept instead of being
    ''' cleared.
    ''' </summary>
    Private Sub OnPreferenceChanged()
        Try
            m_IsEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(2053), False, False)

        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629), , Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' When this equals resource string 94 at the end of a draw, the view is refreshed once more
    ''' and the state switches to resource string 101, so the extra refresh happens only once per
    ''' setting.
    ''' </summary>
    Private m_refreshState As String
    ' Called on each paint event 
    Private Sub pScrnDsp_AfterDraw(ByVal Display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            If m_refreshState = ResourceStrings.GetString(94) Then
                m_pActiveView.Refresh()
                m_refreshState = ResourceStrings.GetString(101)
            End If
            Exit Sub

        Catch ex As Exception
            Dim ResponseBox As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698), , Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Caches the focus map as active view, together with its screen display and transform.
    ''' Assigning m_pActiveViewEvents also starts AfterDraw notifications for that map.
    ''' </summary>
    Public Overrides Sub OnClick()

        Dim mxDocument As IMxDocument

        Dim pApplication As IApplication
        pApplication = MapSession.MxApplication
        mxDocument = pApplication.Document
        m_pActiveView = mxDocument.FocusMap
        pDisplayTrans = m_pActiveView.ScreenDisplay.DisplayTransformation
        Me.m_pActiveViewEvents = mxDocument.FocusMap
        pScrnDsp = m_pActiveView.ScreenDisplay

    End Sub

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim pPoint As IPoint
        Dim pEnv As IEnvelope
        Dim strGaps_Method As String
        Dim retValue As String
        Try
            ' Check to see if keyCode pressed is key to trigger
            pPoint = pDisplayTrans.ToMapPoint(miX, miY)
            pEnv = pPoint.Envelope
            pEnv.Expand(1.1, 1.1, True)

            ' Only the A key is handled; every other key falls through with no effect.
            Select Case keyCode
                Case Keys.A
                    strGaps_Method = SettingsAccessor.Settings.Gaps_Method
                    Dim pETAreaSelect As New ChoiceWithOptionsDialog
                    retValue = pETAreaSelect.getModalResult(ResourceStrings.GetString(41780), _
                                                            ResourceStrings.GetString(41799), _
                                                            strGaps_Method, _
                                                            pEnv, _
                                                            ResourceStrings.GetString(41826))

                    ' An empty dialog result, such as from cancelling, keeps the stored method,
                    ' but the settings are saved in either case.
                    If Len(retValue) > 0 Then
                        SettingsAccessor.Settings.Gaps_Method = retValue
                    End If

                    SettingsAccessor.Settings.Save()

                    Exit Sub
            End Select

        Catch ex As Exception
            Dim ResponseBox As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.GetString(106), , Nothing)
        End Try
    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    ''' <summary>
    ''' Tracks a rectangle, projects it into the current edit layer's spatial reference and, when it
    ''' holds features, runs ET_DrawGaps in one undoable editor operation. It then invalidates the
    ''' screen and refreshes the attribute table.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, _
                                     ByVal Shift As Integer, _
                                     ByVal X As Integer, _
                                     ByVal Y As Integer)

        Dim boolRes As Boolean
        Dim intSelCount As Integer
        Dim lngErrors As Long
        Dim pActiveView As IActiveView
        Dim mxDocument As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pEditLayers As IEditLayers
        Dim pEditor As IEditor ' IEditor
        Dim pFeatLayer As IFeatureLayer
        Dim pFC As IFeatureClass
        Dim pRubberBand As IRubberBand = New RubberEnvelope '     As New RubberEnvelope
        Dim pGeoDS As IGeoDataset
        Dim pSpatialRef As ISpatialReference
        Dim area As IEnvelope
        Dim pInvalidArea As IInvalidArea
        Dim pFeatCur As IFeatureCursor = Nothing
        Dim strGaps_Method As String
        Dim pMouseCursor As IMouseCursor
        Dim App As IApplication
        Dim blnOpStarted As Boolean = False


        Try
            ' The runner is created lazily and shared through MapSession, so later presses reuse
            ' it.
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New TGTEGenFunRun

            pEditor = EditorAccess.GetEditor()
            m_blnStartedSession = True
            pEditor = EditorAccess.GetEditor()

            App = MapSession.MxApplication
            mxDocument = App.Document
            pMap = mxDocument.FocusMap
            pActiveView = pMap
            pEditLayers = pEditor

            pRubberBand = New RubberEnvelope

            ' TrackNew blocks while the user drags; a Nothing result makes the method exit without
            ' touching data.
            area = pRubberBand.TrackNew(mxDocument.ActiveView.ScreenDisplay, Nothing)
            m_blnStartedSession = False

            If area Is Nothing Then Exit Sub

            ' The editor's current layer is used as a feature layer, so the cast assumes a feature
            ' layer is selected for editing.
            pFeatLayer = pEditLayers.CurrentLayer
            pFC = pFeatLayer.FeatureClass
            pGeoDS = pFC
            pSpatialRef = pGeoDS.SpatialReference
            ' The rectangle is drawn in map coordinates; tagging it with the map's reference and
            ' then projecting it makes the count and cursor queries use the feature class's
            ' coordinates.
            area.SpatialReference = pMap.SpatialReference
            area.Project(pSpatialRef)

            ' With a count of zero no operation is started and nothing is redrawn.
            intSelCount = GeoHelper.CountFeatures(area, pFC, pSpatialRef, ResourceStrings.GetString(266))
            If intSelCount > 0 Then

                strGaps_Method = SettingsAccessor.Settings.Gaps_Method
                pInvalidArea = New InvalidArea

                ' Regions recorded during ET_DrawGaps are redrawn on the editor's display through
                ' this invalid area.
                pInvalidArea.Display = pEditor.Display

                ' Start modifying data
                pEditor.StartOperation()
                ' Set right after StartOperation so the catch aborts only an operation that is
                ' actually open.
                blnOpStarted = True

                pFeatCur = GeoHelper.GetFeatureCursor(area, pFC, pSpatialRef, ResourceStrings.GetString(266), ResourceStrings.GetString(474))


                pMouseCursor = New MouseCursor
                pMouseCursor.SetCursor(2)

                ' The operation is stopped whatever Boolean this returns; only an exception leads
                ' to AbortOperation.
                boolRes = MapSession.GenFunRunner.ET_DrawGaps(pFeatLayer, area, pInvalidArea, Nothing, True, strGaps_Method, CType(MapSession.MxApplication, AppRef))

                'mark the extent for refreshing
                pInvalidArea.Invalidate(esriScreenCache.esriNoScreenCache)

                ' Closes the operation under the label from resource string 41903, making all the
                ' edits one undo step.
                pEditor.StopOperation(ResourceStrings.GetString(41903))
                blnOpStarted = False

                TableRefresher.ET_RefreshTable(pFeatLayer)
            End If


        Catch ex As Exception
            ' Rolls back any partial edits before the error message is shown.
            If blnOpStarted Then pEditor.AbortOperation()
            Dim ResponseBox As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(33666) & lngErrors, , Nothing)


        Finally

            ' COM objects are released in Finally on every path; pFeatCur stays Nothing when no
            ' features were found.
            MapHelpers.ETReleaseObject(mxDocument)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pFeatCur)

            pEditor = Nothing
            pActiveView = Nothing
            area = Nothing
            pRubberBand = Nothing
            pEditLayers = Nothing
            pFeatLayer = Nothing
            pFC = Nothing
            pSpatialRef = Nothing
            pInvalidArea = Nothing
            pMouseCursor = Nothing
            pGeoDS = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Only records the position; OnKeyUp reads it because key events carry no coordinates.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, _
                                     ByVal Shift As Integer, _
                                     ByVal X As Integer, _
                                     ByVal Y As Integer)

        Try
            ' Trap current mouse position for KeyUp action! 
            miX = X
            miY = Y

        Catch ex As Exception
            Dim ResponseBox As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4808), , Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Left empty because the whole drag is handled by TrackNew inside OnMouseDown.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, _
                                   ByVal Shift As Integer, _
                                   ByVal X As Integer, _
                                   ByVal Y As Integer)

    End Sub


End Class
End Namespace
