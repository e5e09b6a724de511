' Places point features on the editor's current layer at a snapped cursor position, and fills in
' their attributes from a grid of checked rows on a shared attribute form held in
' MapSession.LayerHandler. Each mouse move converts the screen position to a map point, snaps it
' through the editor's snap environment, and redraws the snap agent by inverting the old and new
' positions. A left click copies and projects that point into the layer's spatial reference,
' builds an attribute object from the grid, and adds the feature inside an edit operation. Any
' other button searches around the point and copies the found feature's field values back into the
' grid. OnClick must run before the mouse and key handlers, because it sets the display
' transformation they use.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports Support

Namespace EvdaTo

''' <summary>
''' ComClass exposes the tool to COM under the three ids below, and ProgId gives it a name that
''' registered ArcMap command categories can find.
''' </summary>
<ComClass(ETDrawPointA.ClassId, ETDrawPointA.InterfaceId, ETDrawPointA.EventsId), _
ProgId("RenveTia10.ETDrawPointA")> _
Public NotInheritable Class ETDrawPointA
    Inherits BaseTool

#Region "Class Constants"
    ''' <summary>
    ''' These ids are the tool's fixed COM identity, so changing any of them makes existing
    ''' registrations point at a class that no longer matches.
    ''' </summary>
    Public Const ClassId As String = "97dfde12-28d4-4b16-9d1a-3b514b88b6b5"
    Public Const InterfaceId As String = "625e87bc-2805-489a-beed-245f83529551"
    Public Const EventsId As String = "4e5907ba-9da8-44cc-a678-b63af0ccb17f"
#End Region

#Region "Class Members"

    ''' <summary>
    ''' Set in OnCreate. The same object is also cast to the events field and to m_pSnapEnvironment,
    ''' so all three refer to one editor.
    ''' </summary>
    Dim m_pEditor As IEditor

    ' Editor events
    Dim WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor

    ' Active view events of the focus map
    Dim WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map

    ''' <summary>
    ''' Backs Enabled. It is recomputed in OnCreate (only while an edit session is active) and in
    ''' the start and stop operation handlers, and it stays False until one of these sets it.
    ''' </summary>
    Dim m_bEnabled As Boolean

    ''' <summary>
    ''' Compared in the AfterDraw handler. Only when it equals resource string 94 does that handler
    ''' force a refresh and switch it to resource string 101.
    ''' </summary>
    Dim m_refreshState As String

    ' Reference to the Focus Map (Data Frame)
    Dim m_pActiveView As IActiveView
    ''' <summary>
    ''' Assigned in OnClick. OnMouseMove and OnKeyUp call ToMapPoint on it, so before the first
    ''' OnClick those handlers fail and fall into their Catch blocks.
    ''' </summary>
    Dim m_pDisplayTransform As IDisplayTransformation
    Dim m_pScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' The screen position recorded on each mouse move, which OnKeyUp converts to map coordinates
    ''' to place its dialog.
    ''' </summary>
    Dim m_lastX As Integer
    Dim m_lastY As Integer
    Dim m_bState As Boolean

    Dim m_pPoint As IPoint

    ' Current status bar
    Dim m_pStatusBar As IStatusBar

    Dim m_pInvalidEnvelope As IEnvelope
    Dim m_lCount As Long

    ' Snapping environment
    Dim m_pSnapEnvironment As ISnapEnvironment
    ''' <summary>
    ''' The current snapped location in map coordinates. OnMouseMove replaces it on every move, and
    ''' OnMouseDown reads it instead of the click's own X and Y.
    ''' </summary>
    Dim m_pSnapPoint As IPoint
    ''' <summary>
    ''' Tracks whether the agent is drawn at m_pSnapPoint. InvertAgent inverts the display, so
    ''' drawing at the same spot a second time erases the agent, and this flag decides whether an
    ''' erase is needed first.
    ''' </summary>
    Dim m_bAgentDrawn As Boolean
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called by regasm on registration, and hands the type to the ArcGIS category registrar.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Unregistrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Builds the category key by formatting resource string 1 with the class GUID, then adds the
    ''' key to the MxCommands category. Unregistration below formats the same key, so the two must
    ''' stay in step.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim key As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(key)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim key As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(key)
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Fills the BaseTool caption, category, message, tooltip, name and help fields from resource
    ''' strings. If the cursor cannot be loaded from the embedded image, the exception is swallowed
    ''' and m_cursor is left unset.
    ''' </summary>
    Public Sub New()
        MyBase.m_category = ResourceStrings.GetString(71)
        MyBase.m_caption = ResourceStrings.GetString(1360)
        MyBase.m_message = ResourceStrings.GetString(1421)
        MyBase.m_toolTip = ResourceStrings.GetString(1480)
        MyBase.m_name = ResourceStrings.GetString(2028)
        MyBase.m_helpID = 1040
        MyBase.m_helpFile = MapSession.HelpFilePath

        MyBase.m_bitmap = ImageResources.point_att
        Dim bms As MemoryStream
        Try
            bms = New MemoryStream(ImageResources.CROSS02)
            Me.m_cursor = New System.Windows.Forms.Cursor(bms)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only an ArcMap application hook wires the tool: it stores the application in MapSession,
    ''' subscribes to editor events and gets the snap environment. Enablement is worked out here
    ''' only if editing has already started; otherwise the operation handlers set it later. Any
    ''' other hook disables the base tool, and any exception is shown in a message box titled with
    ''' resource string 71.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If hook Is Nothing Then Exit Sub

            If TypeOf hook Is IMxApplication Then
                ' Set the hook when it is created
                MapSession.MxApplication = DirectCast(hook, IMxApplication)
                m_pEditor = EditorAccess.GetEditor()
                m_pEditorEvents = CType(m_pEditor, ESRI.ArcGIS.Editor.Editor)
                If m_pEditor.EditState = esriEditState.esriStateEditing Then
                    m_bEnabled = GeoHelper.EnableDrawingTools(ResourceStrings.GetString(1146))
                End If

                ' Gives the snap point a valid object before the first mouse move, so Refresh and
                ' OnMouseDown always have a point to pass on.
                m_pSnapPoint = New PointClass

                ' Initialize snapping
                m_pSnapEnvironment = CType(m_pEditor, ISnapEnvironment)

            Else
                MyBase.m_enabled = False
            End If
        Catch
            Dim msgResult As MsgBoxResult = MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try
    End Sub

    ''' <summary>
    ''' The tool holds no state that blocks deactivation, so it always agrees.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returning True marks the right click as handled, so no context menu appears and the click
    ''' reaches OnMouseDown's non-left branch.
    ''' </summary>
    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bEnabled
        End Get
    End Property

    ''' <summary>
    ''' After every edit operation, enablement is re-evaluated and the shared attribute form is
    ''' closed and cleared, so the next OnClick or mouse down builds a fresh one. Any exception here
    ''' disables the tool.
    ''' </summary>
    Private Sub myEditEvents_OnStopOperation() Handles m_pEditorEvents.OnStopOperation
        Try

            m_bEnabled = GeoHelper.EnableDrawingTools(ResourceStrings.GetString(1146))
            If m_bEnabled Then
                Dim editLayers As IEditLayers = CType(m_pEditor, IEditLayers)
                Dim currentClass As IFeatureClass = editLayers.CurrentLayer.FeatureClass
            End If

            If MapSession.LayerHandler IsNot Nothing Then
                MapSession.LayerHandler.Close()
                MapSession.LayerHandler = Nothing
            End If
        Catch
            m_bEnabled = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs at the start of an operation and also closes the shared form. OnMouseDown therefore
    ''' reads the grid before it calls StartOperation. Unlike the stop handler, an exception here
    ''' leaves m_bEnabled as it was.
    ''' </summary>
    Private Sub myEditEvents_OnStartOperation() Handles m_pEditorEvents.OnStartOperation
        Try
            m_bEnabled = GeoHelper.EnableDrawingTools(ResourceStrings.GetString(1146))
            If m_bEnabled Then
                Dim editLayers As IEditLayers = CType(m_pEditor, IEditLayers)
                Dim currentClass As IFeatureClass = editLayers.CurrentLayer.FeatureClass
            End If

            If MapSession.LayerHandler IsNot Nothing Then
                MapSession.LayerHandler.Close()
                MapSession.LayerHandler = Nothing
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Ending the edit session closes the shared form as well, so no attribute form is left open
    ''' without an edit session.
    ''' </summary>
    Private Sub myEditEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        Try

            If MapSession.LayerHandler IsNot Nothing Then
                MapSession.LayerHandler.Close()
                MapSession.LayerHandler = Nothing
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Fires after each draw phase of the focus map. Switching m_refreshState right after the
    ''' Refresh call keeps the refresh it triggers from triggering another.
    ''' </summary>
    Private Sub myViewEvents_AfterDraw(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try

            If m_refreshState = ResourceStrings.GetString(94) Then
                m_pActiveView.Refresh()
                m_refreshState = ResourceStrings.GetString(101)
            End If

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Caches the focus map's view, display transformation, screen display and status bar for the
    ''' other handlers. Assigning the map to the WithEvents field subscribes AfterDraw. If no
    ''' attribute form exists, one is opened here without an anchor point. The document reference is
    ''' released in Finally, even on failure.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim app As IApplication = CType(MapSession.MxApplication, IApplication)
        Dim doc As IMxDocument = DirectCast(app.Document, IMxDocument)
        Dim releaseObj As Object

        Try
            m_pActiveView = CType(doc.FocusMap, IActiveView)
            m_pDisplayTransform = m_pActiveView.ScreenDisplay.DisplayTransformation
            m_pActiveViewEvents = DirectCast(doc.FocusMap, ESRI.ArcGIS.Carto.Map)
            m_pScreenDisplay = m_pActiveView.ScreenDisplay
            m_pStatusBar = app.StatusBar
            m_lCount = 0

            m_bAgentDrawn = False
            If MapSession.LayerHandler Is Nothing Then
                MapSession.LayerHandler = New DomainAttributeForm

                With MapSession.LayerHandler
                    .AppDisplay = MapSession.MxApplication.Display
                    .MxDocument = doc
                    .Show()
                End With

            End If
        Catch
        Finally
            releaseObj = doc
            MapHelpers.ETReleaseObject(releaseObj)
        End Try
    End Sub

    ''' <summary>
    ''' Pressing A opens a modal choice dialog seeded with the saved polyline action and placed from
    ''' the last cursor position. A non-empty choice replaces the setting, and the settings are then
    ''' saved. The dialog is disposed in Finally on every path.
    ''' </summary>
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim modalDialog As New ChoiceWithOptionsDialog
        Try

            Dim new_stnInfo As IEnvelope
            Dim pt As IPoint = m_pDisplayTransform.ToMapPoint(m_lastX, m_lastY)

            new_stnInfo = pt.Envelope
            new_stnInfo.Expand(1.1, 1.1, True)

            Dim modalResult As String
            Dim currentAction As String
            If keyCode = Keys.A Then
                currentAction = SettingsAccessor.Settings.Pl_PolylineAction
                modalResult = modalDialog.getModalResult(ResourceStrings.GetString(1153), ResourceStrings.GetString(1178), currentAction, new_stnInfo, ResourceStrings.GetString(1205))
                If Len(modalResult) > 0 Then
                    SettingsAccessor.Settings.Pl_PolylineAction = modalResult
                End If
                SettingsAccessor.Settings.Save()
            End If
        Catch
            Dim msgResult As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.GetString(106))
        Finally
            modalDialog.Dispose()
        End Try
    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    ''' <summary>
    ''' Both branches first show the attribute form anchored at the snapped point, and they do so
    ''' even when no edit session is active. A left click then creates a feature, and any other
    ''' button reads attributes from the feature under the cursor.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim doc As IMxDocument = Nothing
        Dim focusMap As IMap = Nothing
        Dim releaseObj As Object
        Dim bOpStarted As Boolean = False

        Try

            ' This is the same object as m_pSnapPoint, not a copy, so it is in map coordinates and
            ' serves as both the form anchor and the search centre.
            Dim clickPoint As IPoint = m_pSnapPoint
            DrawPointAttributes(clickPoint)
            ' The feature-adding runner is created once and then kept in MapSession for later
            ' clicks.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If
            Dim pEditor As IEditor = EditorAccess.GetEditor()
            Dim isEditing As Boolean = MapHelpers.IsEditingEnabled(pEditor)
            ' Outside an edit session, the method stops here, after the form is shown but before
            ' any layer is touched.
            If Not isEditing Then Exit Sub
            Dim app As IApplication = CType(MapSession.MxApplication, IApplication)
            doc = DirectCast(app.Document, IMxDocument)
            focusMap = doc.FocusMap
            Dim editingLayers As IEditLayers = DirectCast(pEditor, IEditLayers)
            Dim currentEditLayer As IFeatureLayer = editingLayers.CurrentLayer
            Dim featureClass As IFeatureClass = currentEditLayer.FeatureClass
            Dim geoDataset As IGeoDataset = DirectCast(currentEditLayer, IGeoDataset)
            Dim layerReference As ISpatialReference = geoDataset.SpatialReference
            Dim mapReference As ISpatialReference = focusMap.SpatialReference

            If Button = 1 Then
                ' editPoint is a copy of m_pSnapPoint, so SpatialReference and Project leave the
                ' tool's stored snap point in map coordinates.
                Dim editPoint As IPoint = DirectCast(DirectCast(m_pSnapPoint, IClone).Clone(), IPoint)
                ' Marks the copy as being in map coordinates so that Project can convert it into
                ' the edit layer's own spatial reference before the feature is stored.
                editPoint.SpatialReference = mapReference
                editPoint.Project(layerReference)
                ' The invalid area covers the new point's envelope, so only that spot is redrawn
                ' once the feature is added.
                Dim invalidArea As IInvalidArea = New InvalidAreaClass
                invalidArea.Add(editPoint.Envelope)
                ' The grid must be read before StartOperation, because this class's
                ' OnStartOperation handler closes LayerHandler and sets it to Nothing.
                Dim attributes As Object = SetAttributes()

                pEditor.StartOperation()
                ' The flag lets the Catch block abort only an operation that this call opened. An
                ' error raised before StartOperation leaves the editor's state alone.
                bOpStarted = True
                ' The runner receives the layer, the projected point, the invalid area and the
                ' attribute object, so it can store the feature and mark the region for redraw.
                Dim added As Boolean = MapSession.GenFunRunner.ET_AddPointA(currentEditLayer, editPoint, invalidArea, attributes, True, CType(MapSession.MxApplication, AppRef))
                pEditor.StopOperation(ResourceStrings.GetString(1248))
                bOpStarted = False
                ' The table is refreshed after the operation closes, so open attribute tables show
                ' the committed feature.
                TableRefresher.ET_RefreshTable(currentEditLayer)
                invalidArea.Display = pEditor.Display
                ' Invalidating all screen caches makes the new point appear, whichever cache layer
                ' it draws into.
                invalidArea.Invalidate(CShort(esriScreenCache.esriAllScreenCaches))

            Else
                ' Expand with asRatio False grows each side by the tolerance. For example, a
                ' tolerance of 5 turns a point at (100, 200) into the box 95–105 by 195–205.
                Dim SearchTolerance As Double = doc.SearchTolerance
                Dim searchEnvelope As IEnvelope = clickPoint.Envelope
                searchEnvelope.Expand(SearchTolerance, SearchTolerance, False)
                FindPointAttributes(searchEnvelope, featureClass, layerReference, featureClass)
            End If


        Catch
            ' Rolls back a half-finished add, so a failed ET_AddPointA leaves no open operation
            ' behind.
            If bOpStarted Then EditorAccess.GetEditor().AbortOperation()
            Dim msgResult As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(1275))
        Finally
            releaseObj = doc
            MapHelpers.ETReleaseObject(releaseObj)

        End Try
    End Sub

    ''' <summary>
    ''' The old agent must be erased before m_pSnapPoint is reassigned, because InvertAgent has to
    ''' repeat the exact point it drew. After the first move, the flag stays True, so every later
    ''' move erases before it draws.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try

            m_lastX = X
            m_lastY = Y

            If m_bAgentDrawn = True Then
                m_pEditor.InvertAgent(m_pSnapPoint, 0)
            End If
            m_bAgentDrawn = True

            m_pSnapPoint = m_pDisplayTransform.ToMapPoint(X, Y)


            ' SnapPoint moves the point in place onto a snap target, when one lies within the snap
            ' tolerance. Otherwise the point stays at the raw cursor position.
            Dim snapped As Boolean = m_pSnapEnvironment.SnapPoint(m_pSnapPoint)
            m_pEditor.InvertAgent(m_pSnapPoint, 0)

        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(443))
        End Try

    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

    ''' <summary>
    ''' When the display repaints, the agent is drawn again at the current snap point on the
    ''' supplied device context, so the snap marker stays visible after a redraw.
    ''' </summary>
    Public Overrides Sub Refresh(ByVal hDC As Integer)

        Dim app As IApplication = CType(MapSession.MxApplication, IApplication)
        Dim doc As IMxDocument = DirectCast(app.Document, IMxDocument)

        Try
            m_pEditor.InvertAgent(m_pSnapPoint, hDC)

        Catch ex As Exception

        Finally
            Dim releaseObj As Object = doc
            MapHelpers.ETReleaseObject(releaseObj)
        End Try

    End Sub

    Public Overrides Sub OnDblClick()

    End Sub

    ''' <summary>
    ''' Shows the form if it does not exist or is hidden, and anchors it at the given point. A form
    ''' that is already visible is left as it is, including its anchor point.
    ''' </summary>
    Private Sub DrawPointAttributes(ByVal pPoint As IPoint)

        Dim showForm As Boolean
        Dim app As IApplication = CType(MapSession.MxApplication, IApplication)
        Dim doc As IMxDocument = DirectCast(app.Document, IMxDocument)
        Dim releaseObj As Object

        Try
            If MapSession.LayerHandler Is Nothing Then
                MapSession.LayerHandler = New DomainAttributeForm
                showForm = True
            ElseIf MapSession.LayerHandler.Visible = False Then
                showForm = True
            Else
                showForm = False
            End If

            If showForm Then
                With MapSession.LayerHandler
                    .MxDocument = doc
                    .AppDisplay = MapSession.MxApplication.Display
                    .AnchorPoint = pPoint
                    .Show()
                End With
            End If

        Catch
            releaseObj = doc
            MapHelpers.ETReleaseObject(releaseObj)
        End Try
    End Sub

    ''' <summary>
    ''' Only the first feature returned by the cursor is used. For each grid row, column 0 holds the
    ''' field name, column 1 the checkbox and column 2 the value. A checked row gets the trimmed
    ''' value, or resource string 487 when the field is null. An unchecked row is blanked. Rows
    ''' whose field the feature lacks are left unchanged.
    ''' </summary>
    Private Sub FindPointAttributes(ByVal searchEnvelope As IEnvelope, ByVal featureClass As IFeatureClass, ByVal spatialReference As ISpatialReference, ByVal targetClass As IFeatureClass)
        ' Find points in the envelope and copy their attributes into the grid

        Try

            Dim featureCursor As IFeatureCursor = GeoHelper.GetFeatureCursor(searchEnvelope, featureClass, spatialReference, ResourceStrings.GetString(266), ResourceStrings.GetString(474))
            Dim foundFeature As IFeature = featureCursor.NextFeature
            If Not foundFeature Is Nothing Then

                Dim flds As Integer = 0
                Dim fieldName As String
                Dim rowIndex As Integer
                Dim checkCell As DataGridViewCheckBoxCell
                Dim isChecked As Boolean
                Dim fieldValue As String

                For rowIndex = 0 To MapSession.LayerHandler.PFlexGridAtt.RowCount - 1
                    fieldName = MapSession.LayerHandler.PFlexGridAtt.Rows(rowIndex).Cells(0).Value.ToString
                    flds = foundFeature.Fields.FindField(fieldName)
                    If flds <> -1 Then

                        checkCell = CType(MapSession.LayerHandler.PFlexGridAtt.Rows(rowIndex).Cells(1), DataGridViewCheckBoxCell)
                        isChecked = CType(checkCell.Value, Boolean)

                        If isChecked = True Then
                            fieldValue = foundFeature.Value(flds).ToString

                            If foundFeature.Value(flds) IsNot DBNull.Value Then
                                MapSession.LayerHandler.PFlexGridAtt.Rows(rowIndex).Cells.Item(2).Value = Trim(fieldValue)
                            Else
                                MapSession.LayerHandler.PFlexGridAtt.Rows(rowIndex).Cells.Item(2).Value = ResourceStrings.GetString(487)
                            End If
                        Else
                            MapSession.LayerHandler.PFlexGridAtt.Rows(rowIndex).Cells.Item(2).Value = ""
                        End If


                    End If
                Next

            End If

            ' Runs whether or not a feature was found, so the grid's display is brought up to date
            ' on every search.
            MapSession.LayerHandler.PFlexGridAtt.RefreshEdit()

        Catch
            Dim msgResult As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.GetString(500))
        End Try
    End Sub


    ''' <summary>
    ''' Creates a COM object by the ProgID in resource string 517. Then, for each checked row with a
    ''' non-Nothing value, it calls the method named by resource string 571 with the name and value,
    ''' but only when the property named by resource string 558 returns False for that field name.
    ''' If rows repeat a field name, the later ones can be skipped by that check. On error, a
    ''' message is shown and Nothing is returned.
    ''' </summary>
    Private Function SetAttributes() As Object
        Dim attributeList As Object
        Dim checkCell As DataGridViewCheckBoxCell
        Dim flds As Integer
        Dim fieldName As String
        Dim fieldValue As String

        Try
            attributeList = CreateObject(ResourceStrings.GetString(517))

            MapSession.LayerHandler.PFlexGridAtt.RefreshEdit()

            For flds = 0 To MapSession.LayerHandler.PFlexGridAtt.RowCount - 1
                checkCell = CType(MapSession.LayerHandler.PFlexGridAtt.Rows(flds).Cells(1), DataGridViewCheckBoxCell)

                If CBool(checkCell.Value) = True Then
                    If Not MapSession.LayerHandler.PFlexGridAtt.Rows(flds).Cells(2).Value Is Nothing Then

                        fieldName = MapSession.LayerHandler.PFlexGridAtt.Rows(flds).Cells(0).Value.ToString
                        fieldValue = MapSession.LayerHandler.PFlexGridAtt.Rows(flds).Cells(2).Value.ToString

                        If Not CallByName(attributeList, ResourceStrings.GetString(558), CallType.Get, fieldName) Then
                            CallByName(attributeList, ResourceStrings.GetString(571), CallType.Method, fieldName, fieldValue)
                        End If

                    End If
                End If

            Next flds

            Return attributeList
        Catch
            Dim msgResult As MsgBoxResult = MsgBox(Err.Description)

            Return Nothing
        End Try

    End Function

End Class
End Namespace
