' An ArcMap editing tool that smooths the features of the current edit layer lying inside a
' rectangle the user drags on the map. OnCreate hooks the editor's events, and the tool is enabled
' only while an edit session is running and the extension check in GeoHelper succeeds. OnClick
' caches the focus map's view objects, which OnKeyUp and AfterDraw later rely on, so OnClick has
' to run before them. A mouse drag picks the area and reads the flatness and tension settings. The
' features are then passed to the shared GenFunRunner inside one editor operation. Pressing S
' edits and saves the same two settings.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports Support

Namespace EvdaTo
    '''<summary>
    ''' Spline Smooth Tool 工具条目中的平滑线功能
    ''' </summary>
    '''<remarks></remarks>
    <ComClass(ETSmoothTSpline.ClassId, ETSmoothTSpline.InterfaceId, ETSmoothTSpline.EventsId), ProgId("RenveTia10.ETSmoothTSpline")> _
    Public NotInheritable Class ETSmoothTSpline
        Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

        ''' <summary>
        ''' These GUIDs feed the ComClass attribute and set the COM identity under which the tool is
        ''' registered; changing them registers it as a different component.
        ''' </summary>
        Public Const ClassId As String = "679f2a46-e7eb-45c7-af2b-2c6a39aef3a1"
        Public Const InterfaceId As String = "0c1654bc-e5cf-4731-8d31-71a68e24fd88"
        Public Const EventsId As String = "21cb7285-2f2c-4e09-b95e-b4ea4ac44da7"

        ''' <summary>
        ''' Set once in OnCreate and read by Enabled; OnMouseDown fetches its own editor reference
        ''' instead.
        ''' </summary>
        Private m_editor As IEditor
        ''' <summary>
        ''' Assigning an editor here attaches the OnStartEditing and OnStopEditing handlers below;
        ''' until OnCreate assigns it, neither handler fires.
        ''' </summary>
        Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
        ''' <summary>
        ''' Assigned to the focus map in OnClick, which is what attaches the AfterDraw handler.
        ''' </summary>
        Private WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map
        ''' <summary>
        ''' Holds the last result of the extension check; Enabled also requires an active edit
        ''' session.
        ''' </summary>
        Private m_enabled As Boolean
        ''' <summary>
        ''' AfterDraw refreshes the view only while this equals resource string 94, then switches it
        ''' to resource string 101, so each such state causes a single refresh.
        ''' </summary>
        Private m_status2 As String
        Private m_pActiveView As IActiveView
        ''' <summary>
        ''' Cached in OnClick; OnKeyUp uses it to turn the last mouse pixel position into map
        ''' coordinates.
        ''' </summary>
        Private m_pDisplayTrans As IDisplayTransformation
        Private m_curScreenDisplay As ESRI.ArcGIS.Display.IScreenDisplay
        ''' <summary>
        ''' Last pointer position in screen pixels, written by OnMouseMove and read by OnKeyUp.
        ''' </summary>
        Private m_xLoc As Integer
        Private m_yLoc As Integer
        Private b_Rotate_T As Boolean

        ''' <summary>
        ''' Fills the command's category, caption, message, tooltip and name from the resource
        ''' table, and sets a fixed help ID and the shared help file path.
        ''' </summary>
        Public Sub New()
            MyBase.m_category = ResourceStrings.GetETString(71)
            MyBase.m_caption = ResourceStrings.GetETString(15349)
            MyBase.m_message = ResourceStrings.GetETString(53909)
            MyBase.m_toolTip = ResourceStrings.GetETString(54057)
            MyBase.m_name = ResourceStrings.GetETString(54315)
            MyBase.m_helpID = 1011
            MyBase.m_helpFile = MapSession.HelpFilePath

            MyBase.m_bitmap = ImageResources.tSpline7

            Try
                ' The cursor is built from embedded image bytes; if that fails, the exception is
                ' swallowed and the tool keeps the default cursor.
                Dim o As New MemoryStream(ImageResources.Select_Rect_ET)
                m_cursor = New System.Windows.Forms.Cursor(o)

            Catch ex As Exception
            End Try

        End Sub

#Region " COM Registration Function(s) "

        ''' <summary>
        ''' Called by COM registration (for example regasm) to add the tool to the ArcMap command
        ''' category; UnregisterFunction removes it.
        ''' </summary>
        <ComRegisterFunction(), ComVisibleAttribute(False)> _
        Public Shared Sub RegisterFunction(ByVal registerType As Type)
            ' Required for ArcGIS Component Category Registrar support
            regMxCommands(registerType)
        End Sub

        <ComUnregisterFunction(), ComVisibleAttribute(False)> _
        Public Shared Sub UnregisterFunction(ByVal registerType As Type)
            ' Required for ArcGIS Component Category Registrar support
            unregMxCommands(registerType)
        End Sub

#Region "ArcGIS Component Category Registrar generated code"
        Private Shared Sub regMxCommands(ByVal o As Type)
            ' The category key is formed by putting the type's GUID into resource string 1.
            ' Unregistration builds the same key, so both calls address the same entry.
            Dim s As String = String.Format(ResourceStrings.GetETString(1), o.GUID)
            ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(s)

        End Sub
        Private Shared Sub unregMxCommands(ByVal o As Type)
            Dim s As String = String.Format(ResourceStrings.GetETString(1), o.GUID)
            ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(s)

        End Sub

#End Region
#End Region

#Region "Overridden Class Methods"

        ''' <summary>
        ''' Works only when hosted by ArcMap. It stores the application in MapSession for the other
        ''' methods, subscribes to editor events and runs the extension check immediately if editing
        ''' is already under way. Otherwise m_enabled stays False until OnStartEditing runs.
        ''' </summary>
        Public Overrides Sub OnCreate(ByVal hook As Object)
            Try
                If Not (hook Is Nothing) Then

                    If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                        MapSession.MxApplication = hook
                        m_editor = EditorAccess.GetEditor()
                        m_pEditorEvents = m_editor
                        If m_editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                            m_enabled = GeoHelper.ETLoadExtention(ResourceStrings.GetETString(3078))

                        End If
                        MyBase.m_enabled = m_enabled
                    Else
                        ' Any other host disables the tool, and no editor events are hooked.
                        MyBase.m_enabled = False
                        Exit Sub
                    End If

                End If
            Catch ex As Exception
                ' Errors are shown with the Err description, and the enabled state keeps whatever
                ' value it had reached.
                MsgBox(Err.Description(), MsgBoxStyle.OkOnly, ResourceStrings.GetETString(71))
                Exit Sub
            End Try

        End Sub


        ' Enable the button when the editor is started
        Public Overrides ReadOnly Property Enabled() As Boolean
            Get
                ' A successful extension check alone is not enough; outside an edit session the
                ' tool is greyed out.
                Enabled = m_enabled AndAlso MapHelpers.IsEditing(m_editor)
            End Get
        End Property

        Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
            Try
                ' The extension check runs again at the start of every edit session; if it throws,
                ' the tool is disabled and the error details are shown.
                Me.m_enabled = GeoHelper.ETLoadExtention(ResourceStrings.GetETString(3078))
            Catch ex As Exception
                Me.m_enabled = False
                MsgBox(ResourceStrings.GetETString(339) & Err.Number & ResourceStrings.GetETString(352) & Err.Description & ResourceStrings.GetETString(357) & Err.Source & ResourceStrings.GetETString(4546), MsgBoxStyle.OkOnly)
            End Try

        End Sub

        Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
            Try
                ' Stopping an edit session runs the same extension check; Enabled stays False
                ' until an edit session starts again.
                Me.m_enabled = GeoHelper.ETLoadExtention(ResourceStrings.GetETString(3078))
            Catch ex As Exception
                Dim eret As MsgBoxResult
                eret = MsgBox(ResourceStrings.GetETString(339) & Err.Number & ResourceStrings.GetETString(352) & Err.Description & ResourceStrings.GetETString(357) & Err.Source & ResourceStrings.GetETString(4629), MsgBoxStyle.OkOnly)
            End Try
        End Sub

        '''<summary>
        '''这个事件接收屏幕更新请求. 所有的窗口、地图屏幕刷新都应在这个事件中处理
        '''</summary>
        '''<remarks></remarks>
        Private Sub m_pActiveViewEvents_AfterDraw(ByVal Display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw

            ' Seven message pieces (labels, number, description, source, trailer) are joined with
            ' String.Concat when an error occurs.
            Dim es(6) As String
            Try
                If m_status2 = ResourceStrings.GetETString(94) Then
                    m_pActiveView.Refresh()
                    m_status2 = ResourceStrings.GetETString(101)
                End If
            Catch ex As Exception
                es(0) = ResourceStrings.GetETString(339) : es(1) = Err.Number : es(2) = ResourceStrings.GetETString(352) : es(3) = Err.Description
                es(4) = ResourceStrings.GetETString(357) : es(5) = Err.Source
                es(6) = ResourceStrings.GetETString(4698)
                MsgBox(String.Concat(es), MsgBoxStyle.OkOnly)
            End Try
        End Sub

        ''' <summary>
        ''' Caches the focus map as the active view, along with its screen display and
        ''' transformation, and subscribes to its AfterDraw event. OnKeyUp would fail on a null
        ''' m_pDisplayTrans if this had not run first.
        ''' </summary>
        Public Overrides Sub OnClick()
            Dim pApplication As IApplication = MapSession.MxApplication
            Dim pMxDocument As IMxDocument = pApplication.Document
            m_pActiveView = pMxDocument.FocusMap
            m_pDisplayTrans = m_pActiveView.ScreenDisplay.DisplayTransformation
            m_pActiveViewEvents = pMxDocument.FocusMap
            m_curScreenDisplay = m_pActiveView.ScreenDisplay
        End Sub

        ''' <summary>
        ''' Only the S key does anything. The last mouse position is converted to a map point, and
        ''' that point's envelope, expanded by 1.1, is given to the prompt form together with the
        ''' current values and the allowed ranges 2–20 and 1–100.
        ''' </summary>
        Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
            Try
                Dim pEnvelope As ESRI.ArcGIS.Geometry.IEnvelope
                Dim pPoint As IPoint = m_pDisplayTrans.ToMapPoint(m_xLoc, m_yLoc)
                pEnvelope = pPoint.Envelope
                pEnvelope.Expand(1.1, 1.1, True)
                Dim pParameterInput As ComboPromptForm
                Dim SmoothFlatness As Short
                Dim SmoothTension As Short
                Dim pString As String
                Dim eret As MsgBoxResult
                If keyCode = Keys.S Then
                    SmoothFlatness = SettingsAccessor.Settings.TSmoothness
                    SmoothTension = SettingsAccessor.Settings.TTension
                    pParameterInput = New ComboPromptForm()
                    pString = pParameterInput.getModalResult(ResourceStrings.GetETString(15280), SmoothFlatness, SmoothTension, ResourceStrings.GetETString(14829), ResourceStrings.GetETString(14850), 2, 20, 1, 100, pEnvelope)
                    ' The reply is split on the separator string from resource 14865: part 0 is
                    ' flatness and part 1 is tension. A non-numeric part shows a message and exits
                    ' without saving anything.
                    If (IsNumeric(Split(pString, ResourceStrings.GetETString(14865))(0))) Then
                        SmoothFlatness = CShort(Split(pString, ResourceStrings.GetETString(14865))(0))
                    Else
                        eret = MsgBox(ResourceStrings.GetETString(12404), MsgBoxStyle.OkOnly)
                        Exit Sub
                    End If
                    ' Out-of-range values are reset, not clamped. For example, 1 or 21 both become
                    ' 5, while 8 is kept.
                    If SmoothFlatness < 2 Or SmoothFlatness > 20 Then SmoothFlatness = 5

                    ' If the reply has no separator, index 1 raises an exception, which the Catch
                    ' below reports; nothing is saved in that case.
                    If (IsNumeric(Split(pString, ResourceStrings.GetETString(14865))(1))) Then
                        SmoothTension = CShort(Split(pString, ResourceStrings.GetETString(14865))(1))
                    Else
                        MsgBox(ResourceStrings.GetETString(12404), MsgBoxStyle.OkOnly)
                        Exit Sub
                    End If
                    ' For example, a tension of 0 or 150 becomes 30, while 45 is kept.
                    If SmoothTension < 1 Or SmoothTension > 100 Then SmoothTension = 30

                    ' Saving here means the next mouse-down starts with these values, even when it
                    ' does not prompt.
                    SettingsAccessor.Settings.TSmoothness = SmoothFlatness
                    SettingsAccessor.Settings.TTension = SmoothTension
                    SettingsAccessor.Settings.Save()
                End If
            Catch ex As Exception
                MsgBox(Err.Description & ResourceStrings.GetETString(106), MsgBoxStyle.OkOnly)
            End Try
        End Sub

        Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

        End Sub

        '''<summary>
        '''处理鼠标按下事件
        '''</summary>
        '''<param name="Button">被按下的鼠标按键 </param>
        '''<param name="Shift">SHIFT,CRTL,ALT 键状态. 有效的值:
        ''' 1 = SHIFT键 
        ''' 2 = CTRL键
        ''' 4 = ALT键
        ''' SHIFT+CTRL=3，Any combination of Shift, Ctrl, and Alt are allowed. For example, a value of 5 indicates that both Shift and Alt are pressed.</param>
        '''<param name="X">屏幕X坐标(像素)</param>
        '''<param name="Y">屏幕Y坐标(像素)</param>
        '''<remarks></remarks>
        Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

            ' Runs the whole smoothing pass. It tracks a rectangle, chooses the parameters,
            ' projects the rectangle into the layer's coordinate system, counts and selects
            ' features, and runs the smoother inside one edit operation. Finally it redraws and
            ' refreshes the layer's table.
            Dim rvboll As Boolean
            Dim featureCount As Integer
            Dim pActiveView2 As IActiveView
            Dim pEditLayers As ESRI.ArcGIS.Editor.IEditLayers
            Dim pEditor As ESRI.ArcGIS.Editor.IEditor
            Dim pEnvelope4T As ESRI.ArcGIS.Geometry.IEnvelope
            Dim pGFeatureClass3 As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim pGFeatureCursor4 As ESRI.ArcGIS.Geodatabase.IFeatureCursor
            Dim pUnitCur As ESRI.ArcGIS.Carto.IFeatureLayer
            Dim pDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
            Dim pSpacR2 As ESRI.ArcGIS.Geometry.ISpatialReference
            Dim m_map As ESRI.ArcGIS.Carto.IMap
            Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
            Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = Nothing
            m_map = Nothing
            pGFeatureCursor4 = Nothing
            Dim pDelAreaT As ESRI.ArcGIS.Geodatabase.IInvalidArea
            Dim pRubber As ESRI.ArcGIS.Display.IRubberBand
            Dim TrackPolygon As Boolean
            Dim i_Par_Each As Boolean
            Dim b_state As Boolean
            Dim SmoothFlatness As Short
            Dim SmoothTension As Short
            Dim pApplication As ESRI.ArcGIS.Framework.IApplication
            Dim pArea As ESRI.ArcGIS.Geometry.IArea
            Dim ET_G3d4t As ESRI.ArcGIS.Geometry.ISpatialReference
            Dim pParameterInput As ComboPromptForm
            Dim pString As String
            Dim eret As MsgBoxResult
            Dim opStarted As Boolean = False

            Try
                ' The runner is created once and kept in MapSession, so later clicks and other
                ' tools share the same instance.
                If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass()
                pEditor = EditorAccess.GetEditor()

                b_Rotate_T = True
                b_state = MapHelpers.ETRotation_Status(pEditor)
                pApplication = MapSession.MxApplication
                pMxDoc = pApplication.Document
                m_map = pMxDoc.FocusMap
                ET_G3d4t = m_map.SpatialReference
                pActiveView2 = m_map
                pEditLayers = pEditor
                pRubber = New ESRI.ArcGIS.Display.RubberEnvelope
                ' TrackNew blocks while the user drags a rectangle on the screen; it returns
                ' Nothing when nothing is tracked, and the method then exits early.
                pEnvelope4T = pRubber.TrackNew(pMxDoc.ActiveView.ScreenDisplay, Nothing)

                b_Rotate_T = False
                If pEnvelope4T Is Nothing Then Exit Sub
                ' Only features of the editor's current target layer are considered.
                pUnitCur = pEditLayers.CurrentLayer
                pGFeatureClass3 = pUnitCur.FeatureClass

                SmoothFlatness = SettingsAccessor.Settings.TSmoothness
                SmoothTension = SettingsAccessor.Settings.TTension
                i_Par_Each = SettingsAccessor.Settings.TParEach

                ' When TParEach is set, the user is prompted on every drag and the answers are
                ' saved; otherwise the stored values are used without asking.
                If i_Par_Each = True Then
                    pParameterInput = New ComboPromptForm()
                    pString = pParameterInput.getModalResult(ResourceStrings.GetETString(15280), SmoothFlatness, SmoothTension, ResourceStrings.GetETString(14829), ResourceStrings.GetETString(14850), 2, 20, 1, 100, pEnvelope4T)
                    If (IsNumeric(Split(pString, ResourceStrings.GetETString(14865))(0))) Then
                        SmoothFlatness = CShort(Split(pString, ResourceStrings.GetETString(14865))(0))
                    Else
                        eret = MsgBox(ResourceStrings.GetETString(12404), MsgBoxStyle.OkOnly)
                        Exit Sub
                    End If
                    If SmoothFlatness < 2 Or SmoothFlatness > 20 Then SmoothFlatness = 5

                    If (IsNumeric(Split(pString, ResourceStrings.GetETString(14865))(1))) Then
                        SmoothTension = CShort(Split(pString, ResourceStrings.GetETString(14865))(1))
                    Else
                        MsgBox(ResourceStrings.GetETString(12404), MsgBoxStyle.OkOnly)
                        Exit Sub
                    End If
                    If SmoothTension < 1 Or SmoothTension > 100 Then SmoothTension = 30

                    SettingsAccessor.Settings.TSmoothness = SmoothFlatness
                    SettingsAccessor.Settings.TTension = SmoothTension
                    SettingsAccessor.Settings.Save()
                End If

                pDataset = pGFeatureClass3
                pSpacR2 = pDataset.SpatialReference

                ' The envelope is first tagged with the map's spatial reference so that Project
                ' has a source system; it is then converted into the feature class's system, so
                ' the search compares like coordinates.
                pEnvelope4T.SpatialReference = ET_G3d4t
                pEnvelope4T.Project(pSpacR2)

                ' Counts the features meeting the envelope using the filter from resource 266. A
                ' count of zero ends the method before any edit operation is opened, so no empty
                ' undo step is created.
                featureCount = GeoHelper.CountFeatures(pEnvelope4T, pGFeatureClass3, pSpacR2, ResourceStrings.GetETString(266))

                If featureCount <= 0 Then Exit Sub

                pArea = pEnvelope4T

                '增加 PolyArea 绘制
                pDelAreaT = New InvalidArea
                ' Bound to the editor's display and passed to the runner; after the run it is
                ' invalidated across all screen caches so that the changed shapes are redrawn.
                pDelAreaT.Display = pEditor.Display

                If Shift = 1 Then
                    TrackPolygon = True
                Else
                    TrackPolygon = False
                End If

                ' The cursor uses the same envelope, spatial reference and filter as the count, so
                ' featureCount matches the rows it delivers.
                pGFeatureCursor4 = GeoHelper.GetFeatureCursor(pEnvelope4T, pGFeatureClass3, pSpacR2, ResourceStrings.GetETString(266), ResourceStrings.GetETString(287))

                ' Every change the runner makes becomes a single undoable operation. The flag
                ' records that the operation is open, so the Catch aborts only an operation that
                ' actually started.
                pEditor.StartOperation()
                opStarted = True
                pMouseCursor = New MouseCursor
                pMouseCursor.SetCursor(2)

                ' The runner receives the feature class, the cursor, the chosen flatness and
                ' tension, the expected count, the invalid area and the application.
                rvboll = MapSession.GenFunRunner.ET_SmoothRun(pGFeatureClass3, pGFeatureCursor4, ResourceStrings.GetETString(15297), _
                                            SmoothFlatness, SmoothTension, featureCount, pDelAreaT, pSpacR2, MapSession.MxApplication)

                If Not pDelAreaT Is Nothing Then pDelAreaT.Invalidate(esriScreenCache.esriAllScreenCaches)
                ' Commits the operation under the name from resource 15312. The flag is cleared
                ' before the table refresh, so a later error cannot abort an operation that has
                ' already been committed.
                pEditor.StopOperation(ResourceStrings.GetETString(15312))
                opStarted = False

                ' Refreshes the layer's attribute table so that it shows the edited rows.
                TableRefresher.ET_RefreshTable(pUnitCur)

            Catch ex As Exception
                ' Rolls back the changes made since StartOperation before the error is reported.
                If opStarted Then pEditor.AbortOperation()
                Dim es(6) As String
                es(0) = ResourceStrings.GetETString(339) : es(1) = Err.Number : es(2) = ResourceStrings.GetETString(352) : es(3) = Err.Description
                es(4) = ResourceStrings.GetETString(357) : es(5) = Err.Source
                es(6) = ResourceStrings.GetETString(1275)
                MsgBox(String.Concat(es), MsgBoxStyle.OkOnly)
            Finally
                ' This block also runs on every Exit Sub inside the Try, so the document, map and
                ' cursor COM objects are released on each path, including a cancelled rectangle or
                ' a zero count.
                MapHelpers.ETReleaseObject(pMxDoc)
                MapHelpers.ETReleaseObject(m_map)
                MapHelpers.ETReleaseObject(pGFeatureCursor4)
                pEditor = Nothing
                pActiveView2 = Nothing
                pEnvelope4T = Nothing
                pRubber = Nothing
                pEditLayers = Nothing
                pUnitCur = Nothing
                pGFeatureClass3 = Nothing
                pSpacR2 = Nothing
                pDelAreaT = Nothing
                pMouseCursor = Nothing
                pDataset = Nothing
            End Try

        End Sub

        '''<summary>
        '''获取当前的屏幕坐标
        '''</summary>
        '''<param name="Button">被按下的鼠标按键 </param>
        '''<param name="Shift">SHIFT,CRTL,ALT 键状态.  有效的值:
        ''' 1 = SHIFT键 
        ''' 2 = CTRL键
        ''' 4 = ALT键
        ''' SHIFT+CTRL=3，Any combination of Shift, Ctrl, and Alt are allowed. For example, a value of 5 indicates that both Shift and Alt are pressed.</param>
        '''<param name="X">屏幕X坐标(像素)</param>
        '''<param name="Y">屏幕Y坐标(像素)</param>
        '''<remarks></remarks>
        Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
            Dim eg As Exception
            Dim eret As MsgBoxResult
            Try
                ' Recorded on every move so that OnKeyUp can place the S-key prompt at the current
                ' pointer location.
                Me.m_xLoc = X
                Me.m_yLoc = Y
            Catch ex As Exception
                eg = ex
                eret = MsgBox(ResourceStrings.GetETString(339) & Err.Number & ResourceStrings.GetETString(352) & Err.Description & ResourceStrings.GetETString(357) & Err.Source & ResourceStrings.GetETString(4808), MsgBoxStyle.OkOnly)
            End Try

        End Sub

        ''' <summary>
        ''' Smoothing runs entirely in OnMouseDown, because TrackNew already consumes the drag, so
        ''' releasing the button needs no handling here.
        ''' </summary>
        Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        End Sub
#End Region
    End Class
End Namespace
