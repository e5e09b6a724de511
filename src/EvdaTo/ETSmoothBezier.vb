' A map-editing tool that smooths the features of the current edit layer that fall inside a
' rectangle the user drags on the map. Editor events keep the tool's enabled state current, and
' OnClick caches the focus map's view, display transformation and screen display. OnKeyUp depends
' on that cache: it turns the last mouse position stored by OnMouseMove into map coordinates to
' place a prompt. OnMouseDown tracks the rectangle and can prompt for a smoothness value. It then
' projects the rectangle into the feature class's spatial reference and hands the matching
' features to an external smoothing routine inside a single edit operation, which is aborted on
' error. The smoothness value lives in shared settings that both the S key and the mouse path read
' and save.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Editor
Imports Support

Namespace EvdaTo
<ComClass(ETSmoothBezier.ClassId, ETSmoothBezier.InterfaceId, ETSmoothBezier.EventsId), _
ProgId("RenveTia10.ETSmoothBezier")> _
Public NotInheritable Class ETSmoothBezier
    Inherits BaseTool

    ''' <summary>
    ''' The class, interface and events GUIDs form the tool's fixed COM identity; changing any of
    ''' them breaks existing registrations and saved toolbar references.
    ''' </summary>
    Public Const ClassId As String = "d5864c20-1f69-482d-a45d-cc5fd46ef757"
    Public Const InterfaceId As String = "3eef4183-18f2-442b-83c0-760becc1aa5b"
    Public Const EventsId As String = "3d36b732-c315-4a83-8ed1-486a5218e1e3"

    Private m_editor As IEditor
    ''' <summary>
    ''' The same editor object as m_editor, cast to its coclass so the Handles clauses below receive
    ''' OnSetSnapping and OnCurrentTaskChanged.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' Set to the focus map in OnClick so AfterDraw fires for that map.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map
    ''' <summary>
    ''' Enablement reported by the Enabled property and recomputed by the editor event handlers.
    ''' </summary>
    Private m_enabled As Boolean
    Private m_refreshState As String
    Private m_pActiveView As IActiveView
    Private m_pdisplayTransformation As IDisplayTransformation
    Private m_pScreenDis As IScreenDisplay
    ''' <summary>
    ''' Last mouse position in screen pixels, written by OnMouseMove and read by OnKeyUp.
    ''' </summary>
    Private m_X, m_Y As Integer
    ''' <summary>
    ''' Set to True only while the rubber-band rectangle is being tracked in OnMouseDown.
    ''' </summary>
    Private m_bCheckingReshape As Boolean

    Sub New()
        MyBase.New()

        m_category = ResourceStrings.GetString(71)
        m_caption = ResourceStrings.GetString(14901)
        m_message = ResourceStrings.GetString(53049)
        m_toolTip = ResourceStrings.GetString(53205)
        m_name = ResourceStrings.GetString(53441)
        m_helpID = 1011

        m_helpFile = MapSession.HelpFilePath
        m_bitmap = ImageResources.bezier7

        ' A failure to build the cursor from the embedded resource is swallowed, leaving m_cursor
        ' unset rather than stopping construction.
        Try
            Dim ms As New IO.MemoryStream(ImageResources.Select_Rect_ET)
            m_cursor = New Windows.Forms.Cursor(ms)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Called during COM registration and unregistration to add or remove the tool under the
    ''' application's command category.
    ''' </summary>
    <ComVisible(False)> <ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        RegisterAction(registerType)
    End Sub

    <ComVisible(False)> <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        UnregisterAction(registerType)
    End Sub

    Private Shared Sub RegisterAction(ByVal o As Type)
        ' The registry key comes from inserting the type's GUID into a resource format string, so
        ' registration and unregistration build the same key.
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), o.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub UnregisterAction(ByVal o As Type)
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), o.GUID)
        MxCommands.Unregister(regKey)
    End Sub

    ''' <summary>
    ''' Only an ArcMap application hook can enable the tool. A non-ArcMap hook disables it, and a
    ''' null hook leaves the base state untouched.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If hook Is Nothing Then
                Exit Sub
            End If
            If TypeOf hook Is IMxApplication Then
                MapSession.MxApplication = hook

                m_editor = EditorAccess.GetEditor()
                ' This cast is what attaches the WithEvents handlers to the editor.
                m_pEditorEvents = CType(m_editor, Editor)

                ' If no edit session is active yet, m_enabled stays False until an editor event
                ' recomputes it.
                If m_editor.EditState = esriEditState.esriStateEditing Then
                    m_enabled = GeoHelper.IsEditLayerSuitable(ResourceStrings.GetString(3078))
                End If
                MyBase.m_enabled = m_enabled
            Else
                MyBase.m_enabled = False
            End If
        Catch ex As Exception
            Dim s As MsgBoxResult = MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try
    End Sub

    ''' <summary>
    ''' Returns the cached flag, so the value only changes when OnCreate or an editor event handler
    ''' updates it.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_enabled
        End Get
    End Property

    ''' <summary>
    ''' A snapping change triggers a fresh check of whether the current edit layer suits this tool;
    ''' on any error the tool is disabled and the details are shown.
    ''' </summary>
    Private Sub m_editor_OnSetSnapping() Handles m_pEditorEvents.OnSetSnapping
        Try
            m_enabled = GeoHelper.IsEditLayerSuitable(ResourceStrings.GetString(3078))
            Return
        Catch
            m_enabled = False
            Dim s As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & _
            ResourceStrings.GetString(352) & Err.Description & vbCrLf & _
            ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546))
        End Try
    End Sub

    ''' <summary>
    ''' Works like the snapping handler, except that an error leaves m_enabled at its previous
    ''' value.
    ''' </summary>
    Private Sub m_editor_OnCurrentTaskChanged() Handles m_pEditorEvents.OnCurrentTaskChanged

        Try
            m_enabled = GeoHelper.IsEditLayerSuitable(ResourceStrings.GetString(3078))
            Return
        Catch
            Dim s As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & _
            ResourceStrings.GetString(352) & Err.Description & vbCrLf & _
            ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629))
        End Try

    End Sub

    ''' <summary>
    ''' When the state matches the first resource value, the view refreshes once and the state moves
    ''' to a second value. The redraw caused by that refresh therefore does not refresh again.
    ''' </summary>
    Private Sub m_pActiveViewEvents_AfterDraw(ByVal Display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Dim s As MsgBoxResult
        Try
            If m_refreshState = ResourceStrings.GetString(94) Then
                m_pActiveView.Refresh()
                m_refreshState = ResourceStrings.GetString(101)
            End If
        Catch
            s = MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & _
            ResourceStrings.GetString(352) & Err.Description & vbCrLf & _
            ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698))
        End Try
    End Sub

    ''' <summary>
    ''' Caches the display objects that OnKeyUp needs and hooks AfterDraw on the current focus map.
    ''' It runs each time the tool is selected, so a changed focus map is picked up.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pApp As IApplication = MapSession.MxApplication
        Dim pMxDoc As IMxDocument
        pMxDoc = pApp.Document
        m_pActiveView = pMxDoc.FocusMap

        m_pdisplayTransformation = m_pActiveView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = pMxDoc.FocusMap
        m_pScreenDis = m_pActiveView.ScreenDisplay
    End Sub

    ''' <summary>
    ''' Needs OnClick to have run first; otherwise the transformation is Nothing, the call throws,
    ''' and the catch shows the error text.
    ''' </summary>
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim intSmooth As Short
        Dim strInput As String
        Try
            Dim pPoint As IPoint

            pPoint = m_pdisplayTransformation.ToMapPoint(CInt(m_X), CInt(m_Y))

            ' The envelope around the last mouse point is passed to the prompt form along with the
            ' other values.
            Dim pEnv As IEnvelope = pPoint.Envelope
            pEnv.Expand(1.1, 1.1, True)

            Select Case keyCode


                Case Keys.S ' S Key
                    ' Reset the Tolerance
                    '
                    Dim myInput As ComboPromptForm = New ComboPromptForm()
                    intSmooth = SettingsAccessor.Settings.BezierSmoothness
                    ' The prompt is seeded with the saved smoothness, and the values 2 and 20
                    ' passed to it match the range check below.
                    strInput = myInput.getModalResult(ResourceStrings.GetString(14816), CStr(intSmooth), "", ResourceStrings.GetString(14829), ResourceStrings.GetString(14850), 2, 20, 0, 0, pEnv)
                    ' Only the text before the first separator is read. Non-numeric input shows a
                    ' message and exits without changing the saved value.
                    If IsNumeric(Split(strInput, ResourceStrings.GetString(14865))(0)) Then
                        intSmooth = CShort(Split(strInput, ResourceStrings.GetString(14865))(0))
                    Else
                        Dim s As MsgBoxResult = MsgBox(ResourceStrings.GetString(12404))
                        Exit Sub
                    End If
                    ' Out-of-range input is replaced by 5, not clamped: entering 25 or 1 both
                    ' store 5.
                    If intSmooth < 2 Or intSmooth > 20 Then
                        intSmooth = 5
                    End If
                    ' The value is saved immediately, so the next OnMouseDown uses it even when
                    ' per-use prompting is off.
                    SettingsAccessor.Settings.BezierSmoothness = intSmooth
                    SettingsAccessor.Settings.Save()
                Case Else
                    ' No-Op
                    '
            End Select
        Catch
            Dim s As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.GetString(106))
        End Try
    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    ''' <summary>
    ''' One press runs the whole smoothing pass: track a rectangle, pick the value, select features,
    ''' edit them, and redraw.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim featureCount As Integer
        Dim pMxDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pFeatureLayer As IFeatureLayer
        Dim pView As IActiveView
        Dim pEditor As IEditor
        Dim pEditLayers As IEditLayers
        Dim pEnv As IEnvelope
        Dim pFCls As IFeatureClass
        Dim pSpRefCls As ISpatialReference
        Dim pGeoDS As IGeoDataset
        Dim pSpRef As ISpatialReference
        Dim pFCur As IFeatureCursor = Nothing
        Dim pIArea As IArea
        Dim pInvalidArea As IInvalidArea
        Dim pRBand As IRubberBand
        Dim pCursor As ESRI.ArcGIS.Framework.IMouseCursor
        Dim s As String
        Dim bIsUpdate As Boolean
        Dim bIsTableView As Boolean
        Dim bProcessed As Boolean
        Dim bOpStarted As Boolean = False

        Try

            ' The smoothing runtime is created once and shared through MapSession for later
            ' clicks.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRun
            End If

            pEditor = EditorAccess.GetEditor()

            m_bCheckingReshape = True

            bIsTableView = MapHelpers.IsTableView(pEditor)
            Dim pApp As IApplication = MapSession.MxApplication
            pMxDoc = pApp.Document
            pMap = pMxDoc.FocusMap
            pSpRefCls = pMap.SpatialReference
            pView = pMap


            pEditLayers = pEditor

            pRBand = New RubberEnvelopeClass
            ' TrackNew blocks while the user drags. A Nothing result ends the click before any
            ' edit is made.
            pEnv = pRBand.TrackNew(pMxDoc.ActiveView.ScreenDisplay, Nothing)
            m_bCheckingReshape = False
            If pEnv Is Nothing Then
                Exit Sub
            End If

            ' If the current edit layer is not a feature layer, the cast throws and the catch
            ' reports the error.
            pFeatureLayer = CType(pEditLayers.CurrentLayer, IFeatureLayer)
            pFCls = pFeatureLayer.FeatureClass

            Dim intSmooth As Short
            Dim strInput As String
            Dim parEach As Boolean

            intSmooth = SettingsAccessor.Settings.BezierSmoothness
            parEach = SettingsAccessor.Settings.BezierParEach

            ' With per-use prompting on, the same prompt, validation and fallback to 5 as the S
            ' key apply before every run.
            If parEach Then
                Dim myInput As ComboPromptForm = New ComboPromptForm()
                strInput = myInput.getModalResult(ResourceStrings.GetString(14816), CStr(intSmooth), "", ResourceStrings.GetString(14829), ResourceStrings.GetString(14850), 2, 20, 0, 0, pEnv)
                If IsNumeric(Split(strInput, ResourceStrings.GetString(14865))(0)) Then
                    intSmooth = CShort(Split(strInput, ResourceStrings.GetString(14865))(0))
                Else
                    Dim s2 As MsgBoxResult = MsgBox(ResourceStrings.GetString(12404))
                    Exit Sub
                End If
                If intSmooth < 2 Or intSmooth > 20 Then
                    intSmooth = 5
                End If
                SettingsAccessor.Settings.BezierSmoothness = intSmooth
                SettingsAccessor.Settings.Save()
            End If

            pGeoDS = pFCls
            pSpRef = pGeoDS.SpatialReference
            ' The rectangle is in the map's coordinates. Tagging it with the map's reference
            ' before projecting into the class's reference makes the query below compare like with
            ' like.
            pEnv.SpatialReference = pSpRefCls
            pEnv.Project(pSpRef)

            ' An empty selection exits before an edit operation is started, so there is nothing to
            ' abort.
            featureCount = GeoHelper.CountFeatures(pEnv, pFCls, pSpRef, ResourceStrings.GetString(266))
            If featureCount <= 0 Then
                Exit Sub
            End If


            pIArea = pEnv

            ' Collects the screen areas the smoothing routine reports as changed, drawn on the
            ' editor's display.
            pInvalidArea = New InvalidAreaClass
            pInvalidArea.Display = pEditor.Display

            If Shift = 1 Then
                bIsUpdate = True
            Else
                bIsUpdate = False
            End If

            pFCur = GeoHelper.GetFeatureCursor(pEnv, pFCls, pSpRef, ResourceStrings.GetString(266), ResourceStrings.GetString(287))

            ' bOpStarted records that the operation is open, so the catch aborts only an operation
            ' that was actually started.
            pEditor.StartOperation()
            bOpStarted = True

            pCursor = New ESRI.ArcGIS.Framework.MouseCursor
            pCursor.SetCursor(2)
            ' Passes the feature class, the cursor over the selected features, the smoothness
            ' value, the feature count, the invalid-area collector and the application to the
            ' external routine.
            bProcessed = MapSession.GenFunRunner.ET_SmoothRun(pFCls, pFCur, ResourceStrings.GetString(14816), intSmooth, 0, featureCount, pInvalidArea, pSpRef, CType(MapSession.MxApplication, AppRef))

            ' Redraws the collected areas across all screen caches so the smoothed shapes show at
            ' once.
            pInvalidArea.Invalidate(CShort(esriScreenCache.esriAllScreenCaches))

            pEditor.StopOperation(ResourceStrings.GetString(14868))
            bOpStarted = False

            ' Refreshes any attribute table open for the layer so it reflects the edited features.
            Call TableRefresher.ET_RefreshTable(pFeatureLayer)
        Catch
            s = ResourceStrings.GetString(339) & CStr(Err.Number) & _
            ResourceStrings.GetString(352) & Err.Description & vbCrLf & _
            ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(1275)
            ' Rolls back partial edits when the failure happened after StartOperation and before
            ' StopOperation.
            If bOpStarted Then
                pEditor.AbortOperation()
            End If
            Dim s2 As MsgBoxResult = MsgBox(s)
        Finally
            ' Runs on every exit path, including the early Exit Sub returns, releasing the COM
            ' references held for the document, map and cursor.
            Call MapHelpers.ETReleaseObject(pMxDoc)
            Call MapHelpers.ETReleaseObject(pMap)
            Call MapHelpers.ETReleaseObject(pFCur)

            pEditor = Nothing
            pView = Nothing
            pEnv = Nothing
            pRBand = Nothing
            pEditLayers = Nothing
            pFeatureLayer = Nothing
            pFCls = Nothing
            pSpRef = Nothing
            pInvalidArea = Nothing
            pCursor = Nothing
            pGeoDS = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Keeps the pointer position current so an S key press can place its prompt near the cursor.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            m_X = X
            m_Y = Y
        Catch ex As Exception
            Dim s As String = ResourceStrings.GetString(339) & CStr(Err.Number) & _
            ResourceStrings.GetString(352) & Err.Description & vbCrLf & _
            ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4808)
            Dim result As MsgBoxResult = MsgBox(s)
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub


End Class
End Namespace
