' An ArcMap editing tool that lets the user drag a rectangle over a chosen source layer and hands
' the features inside it to a shared runner object, which copies them into the current edit layer
' as one edit operation. Two keys set the tool up. S picks the source layer by name. A opens a
' dialog for the one settings string that matches the edit layer and source geometry pair. Editor
' start and stop events recompute editOK, which drives Enabled, and bPolyline, which selects the
' geometry case. OnClick caches the view and display transformation that OnKeyUp needs, and
' OnMouseMove records the pointer position that OnKeyUp uses to place its dialogs.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor
Imports Support

Namespace EvdaTo

    ''' <summary>
    ''' Fixed GUIDs and ProgId keep the COM identity stable, so RegisterFunction and
    ''' UnregisterFunction always act on the same category entry.
    ''' </summary>
    <ComClass(ETSelectAndCopy.ClassId, ETSelectAndCopy.InterfaceId, ETSelectAndCopy.EventsId), _
     ProgId("RenveTia10.ETSelectAndCopy")> _
    Public NotInheritable Class ETSelectAndCopy
        Inherits BaseTool

        Public Const ClassId As String = "357c3471-3a5c-4bdc-85f6-5f7ace902813"
        Public Const InterfaceId As String = "c957f44e-53a0-4373-aa2c-ff7e94997180"
        Public Const EventsId As String = "a9f2c383-6f2a-406a-9e28-e9d084f585c2"

        ''' <summary>
        ''' Editor fetched in OnCreate and cast to IEditLayers wherever the current edit layer is
        ''' needed.
        ''' </summary>
        Dim m_pEditor As IEditor

        ''' <summary>
        ''' The same editor object, held WithEvents so that SetSnapEnvironment and
        ''' SetCancelSnapEnvironment run when editing starts and stops.
        ''' </summary>
        Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
        ''' <summary>
        ''' Focus map, bound in OnClick, whose AfterDraw event is handled by TurnOff.
        ''' </summary>
        Private WithEvents m_pActiveViewEvents As Map

        ''' <summary>
        ''' Cached result returned by Enabled. It stays False until OnCreate finds an edit session
        ''' already running in a suitable workspace, or until editing starts.
        ''' </summary>
        Dim editOK As Boolean
        ''' <summary>
        ''' When it holds "Hold", the next AfterDraw refreshes the view once and then sets it to
        ''' "Off".
        ''' </summary>
        Dim pOldPS As String
        Dim pCartoActView As IActiveView
        Dim pDispTran As IDisplayTransformation
        Dim pScreenDisplay As IScreenDisplay
        ''' <summary>
        ''' Last pointer position in device pixels, written by OnMouseMove and turned into a map
        ''' point in OnKeyUp.
        ''' </summary>
        Dim m_prevX, m_prevY As Integer
        Dim lineStarted As Boolean
        Dim m_pNewLineFeedback As INewLineFeedback
        Dim m_pStartingPoint As IPoint
        Dim m_pStatusBar As IStatusBar
        Dim m_pEnv As IEnvelope
        Dim m_Index As Long
        Dim pSnapEnv As ISnapEnvironment
        Dim m_pSnapPoint As IPoint
        Dim blnAddressOver As Boolean
        ''' <summary>
        ''' True when the current edit layer is a polygon class and False when it is a polyline
        ''' class. Other shape types leave it unchanged. It decides which setting the A key edits
        ''' and whether OnMouseDown checks the buffer distance.
        ''' </summary>
        Dim bPolyline As Boolean

        ''' <summary>
        ''' Reads category, caption, message, tooltip and name from numbered resource strings, then
        ''' loads the bitmap and cursor from embedded images.
        ''' </summary>
        Public Sub New()

            MyBase.New()

            '---useful static members of BaseCommand that can be set in the class constructor
            m_category = ResourceStrings.ReadResString(71)
            m_caption = ResourceStrings.ReadResString(50784)
            m_message = ResourceStrings.ReadResString(50811)
            m_toolTip = ResourceStrings.ReadResString(51007)
            m_name = ResourceStrings.ReadResString(51333)

            m_helpID = 1022
            m_helpFile = MapSession.HelpFilePath

            '---set bitmap
            m_bitmap = ImageResources.CopyFromLayer

            ' Any failure while building the cursor is swallowed, leaving m_cursor unset rather
            ' than stopping construction.
            Try
                'the ms stream does not need to be explicitly disposed of
                Dim ms As New System.IO.MemoryStream(ImageResources.Select_Rect_ET)
                m_cursor = New Cursor(ms)
            Catch ex As Exception
            End Try

        End Sub

        ''' <summary>
        ''' Runs during COM registration and only forwards to the category registration helper.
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
            ' The key is built by formatting a resource string with the class GUID. Unregistration
            ' builds it the same way, so both calls address the same entry.
            Dim regKey As String = String.Format(ResourceStrings.ReadResString(1), registerType.GUID)
            MxCommands.Register(regKey)
        End Sub

        Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
            Dim regKey As String = String.Format(ResourceStrings.ReadResString(1), registerType.GUID)
            MxCommands.Unregister(regKey)
        End Sub

        ''' <summary>
        ''' Runs once when ArcMap creates the tool. Only an IMxApplication hook can enable it, and a
        ''' Nothing hook leaves m_enabled untouched.
        ''' </summary>
        Public Overrides Sub OnCreate(ByVal hook As Object)
            Try
                If Not hook Is Nothing Then
                    If TypeOf hook Is IMxApplication Then
                        MapSession.MxApplication = CType(hook, IMxApplication)
                        m_pEditor = EditorAccess.GetEditor()
                        m_pEditorEvents = CType(m_pEditor, ESRI.ArcGIS.Editor.Editor)
                        ' editOK is recomputed here only if an edit session is already underway.
                        ' Otherwise it keeps its value until OnStartEditing fires.
                        If m_pEditor.EditState = esriEditState.esriStateEditing Then
                            ' Or, not OrElse, so both workspace checks run every time.
                            editOK = GeoHelper.IsEditWorkspace(ResourceStrings.ReadResString(3078)) Or GeoHelper.EditWorkspaceEditing(ResourceStrings.ReadResString(2053), False, False)
                        End If
                        MyBase.m_enabled = editOK

                    Else
                        MyBase.m_enabled = False
                    End If
                End If
            Catch ex As Exception
                MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.ReadResString(71))
            End Try
        End Sub

        ''' <summary>
        ''' Returns editOK rather than m_enabled, so the tool's availability follows the editor
        ''' events after creation.
        ''' </summary>
        Public Overrides ReadOnly Property Enabled() As Boolean
            Get
                Return editOK
            End Get
        End Property

        ''' <summary>
        ''' On start of editing, recomputes editOK and reads the current edit layer's shape type
        ''' into bPolyline.
        ''' </summary>
        Private Sub SetSnapEnvironment() Handles m_pEditorEvents.OnStartEditing

            Dim featureClass As IFeatureClass

            Try
                editOK = GeoHelper.IsEditWorkspace(ResourceStrings.ReadResString(3078)) Or GeoHelper.EditWorkspaceEditing(ResourceStrings.ReadResString(2053), False, False)
                If editOK Then
                    Dim editLayers As IEditLayers = CType(m_pEditor, IEditLayers)
                    featureClass = editLayers.CurrentLayer.FeatureClass
                    ' Shape types other than polyline and polygon fall through both branches and
                    ' keep the previous bPolyline.
                    If featureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                        bPolyline = False
                    ElseIf featureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
                        bPolyline = True
                    End If
                End If
            Catch ex As Exception
                ' Any failure here, such as having no current layer, disables the tool until the
                ' next editor event.
                editOK = False
                MsgBox("Error Number = " & Err.Number & ControlChars.NewLine & Err.Description & ControlChars.NewLine & Err.Source & ControlChars.NewLine & "clsSnapMid")
            End Try
        End Sub

        ''' <summary>
        ''' Repeats the start-editing checks when editing stops. Unlike the start handler, a failure
        ''' here does not reset editOK.
        ''' </summary>
        Private Sub SetCancelSnapEnvironment() Handles m_pEditorEvents.OnStopEditing

            Dim featureClass As IFeatureClass

            Try
                editOK = GeoHelper.IsEditWorkspace(ResourceStrings.ReadResString(3078)) Or GeoHelper.EditWorkspaceEditing(ResourceStrings.ReadResString(2053), False, False)
                If editOK Then
                    Dim editLayers As IEditLayers = CType(m_pEditor, IEditLayers)
                    featureClass = editLayers.CurrentLayer.FeatureClass
                    If featureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                        bPolyline = False
                    ElseIf featureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
                        bPolyline = True
                    End If
                End If
            Catch ex As Exception
                MsgBox("Error Number = " & Err.Number & ControlChars.NewLine & Err.Description & ControlChars.NewLine & Err.Source & ControlChars.NewLine & "clsSnapMid")
            End Try
        End Sub

        Private Sub TurnOff(ByVal pDisp As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
            Try
                ' One-shot: setting "Off" after the refresh keeps the AfterDraw raised by that
                ' refresh from refreshing again.
                If pOldPS = "Hold" Then
                    'if oldPS is hold and was actually drawing or editing
                    'this is to unhighlight the hovered features
                    pCartoActView.Refresh()
                    pOldPS = "Off"
                End If
            Catch ex As Exception
                MsgBox("Error Number = " & Err.Number & ControlChars.NewLine & Err.Description & ControlChars.NewLine & Err.Source & ControlChars.NewLine & "clsVertices")
                Exit Sub
            End Try
        End Sub

        ''' <summary>
        ''' Caches the focus map's active view, screen display and display transformation. OnKeyUp
        ''' relies on pDispTran, so the tool must be clicked before its keys work.
        ''' </summary>
        Public Overrides Sub OnClick()
            'get references and start up environment variables
            Dim pApp As IApplication = CType(MapSession.MxApplication, IApplication)
            Dim pDoc As IMxDocument = CType(pApp.Document, IMxDocument)
            pCartoActView = CType(pDoc.FocusMap, IActiveView)
            pDispTran = pCartoActView.ScreenDisplay.DisplayTransformation
            ' Assigning the WithEvents field rebinds AfterDraw to whichever map has focus at click
            ' time.
            m_pActiveViewEvents = CType(pDoc.FocusMap, Map)
            pScreenDisplay = pCartoActView.ScreenDisplay
        End Sub

        ''' <summary>
        ''' Only the A and S keys do anything. Any other key just creates and disposes the options
        ''' dialog.
        ''' </summary>
        Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
            Dim frmOpt As New ChoiceWithOptionsDialog
            Try
                ' Converts the last pointer pixel to a map point. Its envelope, scaled by 1.1
                ' about the center, is passed to the dialogs as pEnv.
                Dim pPoint As IPoint = pDispTran.ToMapPoint(m_prevX, m_prevY)
                Dim pEnv As IEnvelope = pPoint.Envelope
                pEnv.Expand(1.1, 1.1, True)

                Dim sResponse, linePolyStr, PriorityStr, PolyPolyResponseStr As String
                Dim Priority As Short
                Dim pResponseStr As String
                Dim pEDIT As IEditLayers
                Dim plyrToSelect As IFeatureLayer
                Dim cliFeatureLayer As IFeatureLayer
                Dim cliFeatureClass As IFeatureClass
                Dim startValS As String
                Select Case keyCode
                    ' A repeats the source layer checks of OnMouseDown, then edits one setting. A
                    ' polygon edit layer with a polyline source edits Polyline_To_Polygon, and
                    ' with any other source edits Priority. A polyline edit layer with a polyline
                    ' source edits Pl_PolylineAction, and with any other source edits
                    ' Pl_PolygonAction.
                    Case Asc("A")
                        startValS = SettingsAccessor.Settings.Source_Layer
                        If startValS = "<None>" Then
                            MsgBox("Set highlight layer using S key before attempting to select features to auto add.")
                            Exit Sub
                        End If
                        pEDIT = CType(m_pEditor, IEditLayers)
                        plyrToSelect = pEDIT.CurrentLayer()
                        cliFeatureLayer = GeoHelper.GetFeatureLayer(startValS)
                        If cliFeatureLayer Is Nothing Then
                            MsgBox("Set highlight layer to a visible layer using S key.")
                            Exit Sub
                        End If
                        ' Layers are compared by name, so a different layer that shares the edit
                        ' layer's name is also rejected.
                        If cliFeatureLayer.Name = (plyrToSelect.Name) Then
                            MsgBox("Highlight layer cannot be current edit layer. Set a different highlight layer using S key.")
                            Exit Sub
                        End If
                        cliFeatureClass = cliFeatureLayer.FeatureClass
                        If bPolyline Then
                            If cliFeatureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                                PolyPolyResponseStr = SettingsAccessor.Settings.Polyline_To_Polygon
                                PolyPolyResponseStr = frmOpt.getModalResult("PL or Polygon Feats", "Command Macro", PolyPolyResponseStr, pEnv, "_ETSelecAndCopy::OnKeyUp::poly~Poly Response String")
                                ' An empty dialog result keeps the stored value; only a non-empty
                                ' answer overwrites it.
                                If Len(PolyPolyResponseStr) > 0 Then
                                    SettingsAccessor.Settings.Polyline_To_Polygon = PolyPolyResponseStr
                                End If
                            Else
                                Priority = SettingsAccessor.Settings.Priority
                                ' Priority is stored as a Short key. It is shown through
                                ' GetItemForKey and mapped back with GetKey, so the dialog works
                                ' with item text while the setting keeps the key.
                                PriorityStr = MapHelpers.GetItemForKey(CStr(Priority))
                                PriorityStr = frmOpt.getModalResult("Zoom, Write, or File Priority", "Use File for larger Sets", PriorityStr, pEnv, "_ETSelecAndCopy::OnKeyUp::Priority String")
                                If Len(PriorityStr) > 0 Then
                                    Priority = CShort(MapHelpers.GetKey(PriorityStr))
                                    SettingsAccessor.Settings.Priority = Priority
                                End If
                            End If
                        Else
                            If cliFeatureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                                linePolyStr = SettingsAccessor.Settings.Pl_PolylineAction
                                linePolyStr = frmOpt.getModalResult("Polygon Selection Action", "Command Macro", linePolyStr, pEnv, "_ETSelecAndCopy::OnKeyUp::poly Line Response String")
                                If Len(linePolyStr) > 0 Then
                                    SettingsAccessor.Settings.Pl_PolylineAction = linePolyStr
                                End If
                            Else
                                linePolyStr = SettingsAccessor.Settings.Pl_PolygonAction
                                linePolyStr = frmOpt.getModalResult("Polygon Selection Action", "Command Macro", linePolyStr, pEnv, "_ETSelecAndCopy::OnKeyUp::poly Poly Response String")
                                If Len(linePolyStr) > 0 Then
                                    SettingsAccessor.Settings.Pl_PolygonAction = linePolyStr
                                End If
                            End If
                        End If
                        ' Saves whether or not any value changed.
                        SettingsAccessor.Settings.Save()
                    ' S prompts for a layer name, and "<None>" serves as the stored marker for no
                    ' layer.
                    Case Asc("S")
                        Dim ET As New PromptDialog
                        sResponse = SettingsAccessor.Settings.Source_Layer
                        ' The marker is swapped for a prompt text, so the dialog never shows
                        ' "<None>" as its default.
                        If sResponse = "<None>" Then
                            sResponse = "Select A Feature Layer"
                        End If
                        pResponseStr = ET.getModalResult("Set Layer To Highlight Selected Features", "Auto Add Selected Source Layer Features to Target Layer", sResponse, pEnv, "_ETSelecAndCopy::OnKeyUp::Layer Response String", False, True)
                        ET.Dispose()
                        If Len(pResponseStr) > 0 Then
                            cliFeatureLayer = GeoHelper.GetFeatureLayer(pResponseStr)
                            ' A name that resolves to no feature layer exits without saving, so
                            ' the previous setting stays.
                            If cliFeatureLayer Is Nothing Then
                                Exit Sub
                            End If
                            SettingsAccessor.Settings.Source_Layer = pResponseStr
                        Else
                            ' An empty answer clears the setting to "<None>", and the A key and
                            ' mouse-down then refuse until S is used again.
                            SettingsAccessor.Settings.Source_Layer = "<None>"
                        End If
                        SettingsAccessor.Settings.Save()
                End Select

            Catch ex As Exception
                MsgBox(Err.Description & " Error in clsPLtest::OnKeyUp uncaughtError:Reset in ET Tool Options")
            Finally
                ' frmOpt is created before the Try, so it is disposed on every path, including the
                ' early Exit Sub returns.
                frmOpt.Dispose()
            End Try
        End Sub

        Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
        End Sub

        ''' <summary>
        ''' The main action: validate the source layer, track a rectangle, count the source features
        ''' in it, then run the copy inside one editor operation.
        ''' </summary>
        Public Overrides Sub OnMouseDown(ByVal Button As Integer, _
              ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
            Dim bSuccess As Boolean
            Dim iFoundCount As Integer
            Dim pActiveView As IActiveView
            Dim pEDIT As IEditLayers
            Dim pEditor As IEditor
            Dim bOpStarted As Boolean = False
            Dim pEvnlope As IEnvelope
            Dim cliFeatureClass As IFeatureClass
            Dim pFCursor As IFeatureCursor = Nothing
            Dim plyrToSelect As ESRI.ArcGIS.Carto.IFeatureLayer
            Dim pGeoDataSet As IGeoDataset
            Dim pSpatRef As ISpatialReference
            Dim pMap As IMap = Nothing
            Dim pMouseCursor As IMouseCursor
            Dim pDoc As IMxDocument = Nothing
            Dim pInvalArea As ESRI.ArcGIS.Geodatabase.IInvalidArea
            Dim rectangle As IRubberBand
            Dim blnAddressOver As Boolean
            Dim dblBufferDistance As Double
            Dim pApp As IApplication
            Dim cliFeatureLayer As IFeatureLayer
            Dim PriorityStr, polyPolyStr, actionSt, linePolyStr, startValS As String
            Dim buffDist As Double
            Dim ET As NumericInputForm
            Dim Priority As Short

            Try
                ' The runner is created on first use and reused through MapSession afterwards.
                If MapSession.GenFunRunner Is Nothing Then
                    MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass()
                End If
                pEditor = EditorAccess.GetEditor()
                pApp = CType(MapSession.MxApplication, IApplication)
                pDoc = CType(pApp.Document, IMxDocument)
                pMap = pDoc.FocusMap
                pActiveView = CType(pMap, IActiveView)
                pEDIT = CType(pEditor, IEditLayers)
                startValS = SettingsAccessor.Settings.Source_Layer
                ' Same checks as the A key: a source layer must be set, must resolve to a layer,
                ' and must differ by name from the edit layer.
                If startValS = "<None>" Then
                    MsgBox("Set highlight layer using S key before attempting to select features to copy and add.")
                    Exit Sub
                End If
                plyrToSelect = pEDIT.CurrentLayer
                cliFeatureLayer = GeoHelper.GetFeatureLayer(startValS)
                If cliFeatureLayer Is Nothing Then
                    MsgBox("Set highlight layer to a visible layer using S key.")
                    Exit Sub
                End If
                If cliFeatureLayer.Name = (plyrToSelect.Name) Then
                    MsgBox("Highlight layer cannot be current edit layer. Set a different highlight layer using S key.")
                    Exit Sub
                End If
                rectangle = New RubberEnvelope
                ' TrackNew blocks while the user drags a box on the screen display. A Nothing
                ' result ends the click without any edit.
                pEvnlope = CType(rectangle.TrackNew(pActiveView.ScreenDisplay, Nothing), IEnvelope)
                If pEvnlope Is Nothing Then Exit Sub

                cliFeatureClass = cliFeatureLayer.FeatureClass
                pGeoDataSet = CType(cliFeatureClass, IGeoDataset)
                pSpatRef = pGeoDataSet.SpatialReference

                ' The tracked box is tagged with the map's spatial reference and then projected
                ' into the source class's reference, so counting and copying run in source
                ' coordinates.
                pEvnlope.SpatialReference = pMap.SpatialReference
                pEvnlope.Project(pSpatRef)
                iFoundCount = GeoHelper.CountFeatures(pEvnlope, cliFeatureClass, pSpatRef, "frmMainET::Sel By Lines")
                ' With no features in the box, no edit operation is started.
                If iFoundCount <= 0 Then
                    Exit Sub
                End If

                ' Every action setting is read and passed to the runner, whatever the geometry
                ' pair. PriorityStr is the numeric key as text, so a Priority of 2 gives "2".
                linePolyStr = SettingsAccessor.Settings.Pl_PolylineAction
                actionSt = SettingsAccessor.Settings.Pl_PolygonAction
                polyPolyStr = SettingsAccessor.Settings.Polyline_To_Polygon
                Priority = SettingsAccessor.Settings.Priority
                PriorityStr = Priority.ToString
                dblBufferDistance = SettingsAccessor.Settings.Buffer_Distance
                ' Only a polygon edit layer with a polyline source and the "Buffer" action needs a
                ' positive buffer distance. For example, a stored 0 with an entered 5 stores and
                ' uses 5, while entering 0 or less aborts before any edit begins.
                If bPolyline Then
                    If cliFeatureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                        If polyPolyStr = "Buffer" Then
                            If dblBufferDistance <= 0 Then
                                ET = New NumericInputForm
                                buffDist = ET.getModalResult("Buffer Distance", CStr(dblBufferDistance), "Zoom", False, m_pEnv)
                                ET.Dispose()
                                If buffDist > 0 Then
                                    dblBufferDistance = buffDist
                                    SettingsAccessor.Settings.Buffer_Distance = dblBufferDistance
                                Else
                                    MsgBox("Error when storing search buffer distance")
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                End If
                blnAddressOver = SettingsAccessor.Settings.AddressOver
                ' Collects the screen areas the runner changes, so that only those are redrawn
                ' afterwards.
                pInvalArea = New ESRI.ArcGIS.Carto.InvalidArea
                pInvalArea.Display = pEditor.Display
                ' bOpStarted is set right after StartOperation, so the Catch aborts only an
                ' operation that really began and rolls back a failed copy.
                pEditor.StartOperation()
                bOpStarted = True
                pMouseCursor = New MouseCursor
                pMouseCursor.SetCursor(2)
                ' The runner receives the edit layer, the source layer name, the projected box,
                ' the action strings, the buffer distance and the feature count found above.
                bSuccess = MapSession.GenFunRunner.ET_CopySelectedFromLayer(plyrToSelect, cliFeatureLayer.Name, pInvalArea, pEvnlope, linePolyStr, actionSt, polyPolyStr, PriorityStr, dblBufferDistance, CType(MapSession.MxApplication, AppRef), blnAddressOver, iFoundCount)
                pInvalArea.Invalidate(CShort(esriScreenCache.esriAllScreenCaches))
                ' Closes the operation under a resource-string name, making the whole copy one
                ' undoable edit.
                pEditor.StopOperation(ResourceStrings.ReadResString(50751))
                bOpStarted = False
                ' Refreshes the edit layer's attribute table so the copied rows show up.
                TableRefresher.ET_RefreshTable(plyrToSelect)
            Catch ex As Exception
                If bOpStarted Then pEditor.AbortOperation()
                MsgBox("Error Number = " & Err.Number & ControlChars.NewLine & Err.Description & ControlChars.NewLine & Err.Source & ControlChars.NewLine & "ETSelAndCopy")
            Finally
                ' Runs on every exit path and releases the document, map and cursor COM references
                ' before clearing the locals.
                MapHelpers.ETReleaseObject(pDoc)
                MapHelpers.ETReleaseObject(pMap)
                MapHelpers.ETReleaseObject(pFCursor)

                pEditor = Nothing
                pActiveView = Nothing
                pEvnlope = Nothing
                rectangle = Nothing
                pEDIT = Nothing
                plyrToSelect = Nothing
                cliFeatureClass = Nothing
                pSpatRef = Nothing
                pInvalArea = Nothing
                pMouseCursor = Nothing
                pGeoDataSet = Nothing
            End Try

        End Sub

        ''' <summary>
        ''' Stores the pointer position for OnKeyUp and does nothing else.
        ''' </summary>
        Public Overrides Sub OnMouseMove(ByVal Button As Integer, _
                ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
            Try
                m_prevX = X
                m_prevY = Y

            Catch ex As Exception
                MsgBox("Error Number = " & Err.Number & ControlChars.NewLine & Err.Description & ControlChars.NewLine & Err.Source & ControlChars.NewLine & "clsVertices")
            End Try

        End Sub

        ''' <summary>
        ''' Left empty because TrackNew in OnMouseDown already consumes the drag through to the
        ''' button release.
        ''' </summary>
        Public Overrides Sub OnMouseUp(ByVal Button As Integer, _
                ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        End Sub

    End Class

End Namespace
