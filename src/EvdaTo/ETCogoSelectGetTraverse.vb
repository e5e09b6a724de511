' An ArcMap editing tool that lets the user click on the map, finds the single feature of the
' editor's current layer under the cursor, and loads that feature's traverse and attribute data
' into the shared MapHandler form. OnCreate captures the application and the editor and subscribes
' to the start and stop editing events. Those handlers recompute the enabled flag through
' GeoHelper.SetConnection, and the framework reads that flag through Enabled. AfterDraw can fire
' only after OnClick has stored the focus map's active view and attached the subscription.
' OnMouseDown does the hit test, calls GeometryHelper.GetTraverseInformation and fills the
' attribute grid through Assign_Data_ToDataGridview, while OnMouseUp removes a command item from a
' named command bar.
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports Support

Namespace EvdaTo
''' <summary>
''' The COM attributes expose the class with fixed identifiers and a ProgId so ArcMap can create it;
''' the registration functions below add it to the command category.
''' </summary>
<ComClass(ETCogoSelectGetTraverse.ClassId, ETCogoSelectGetTraverse.InterfaceId, ETCogoSelectGetTraverse.EventsId), _
 ProgId("RenveTia10.ETCogoSelectGetTraverse")> _
Public NotInheritable Class ETCogoSelectGetTraverse
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "ComClass Registration"
    Public Const ClassId As String = "642400fb-df40-40b0-92c5-d5f7744d3da2"
    Public Const InterfaceId As String = "fda98543-4d95-4365-b94d-524a26594027"
    Public Const EventsId As String = "fed392ef-3794-4b5d-86e0-2306a2f9d8e9"

    ''' <summary>
    ''' Weak references record each created instance without keeping it alive, and the lock
    ''' serializes additions to this list, which all instances share.
    ''' </summary>
    Private Shared m_hookList As New System.Collections.Generic.List(Of WeakReference)

    Sub New()
        SyncLock m_hookList
            m_hookList.Add(New WeakReference(Me))
        End SyncLock

        Me.m_category = ResourceStrings.GetETString(71)
        Me.m_caption = ResourceStrings.GetETString(5763)
        Me.m_message = ResourceStrings.GetETString(5810)
        Me.m_toolTip = ResourceStrings.GetETString(5810)
        Me.m_name = ResourceStrings.GetETString(5763)
        Me.m_helpID = 1009
        Me.m_helpFile = ResourceStrings.GetETString(7)
        Me.m_bitmap = ImageResources.select_inverse
        ' The cursor is built from an embedded resource stream; if that fails, the exception is
        ' swallowed and m_cursor stays unset.
        Try
            Dim stream As New MemoryStream(ImageResources.sel_new1)
            MyBase.m_cursor = New System.Windows.Forms.Cursor(stream)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' ComVisible(False) keeps these helpers out of the COM interface; registration tools call them
    ''' with this class's Type.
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
        ' The key comes from formatting a resource string with the type's GUID, so registration
        ' and unregistration produce the same key for the same type.
        Dim sKey As String = String.Format(ResourceStrings.GetETString(1), registerType.GUID)
        MxCommands.Register(sKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetETString(1), registerType.GUID)
        MxCommands.Unregister(sKey)
    End Sub
#End Region
    ''' <summary>
    ''' Editor captured in OnCreate; OnMouseDown reads the edit layers through this field rather
    ''' than its own local.
    ''' </summary>
    Private pEditor As IEditor
    ''' <summary>
    ''' Assigning this WithEvents field connects the start and stop editing handlers; reassigning it
    ''' detaches them from the previous object.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' Set in OnClick; until then the AfterDraw handler never runs.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map
    ''' <summary>
    ''' Backing value for Enabled; it stays False until a connection check succeeds.
    ''' </summary>
    Private m_enbl As Boolean
    Dim m_refreshState As String
    Dim pActiveView As IActiveView
    Dim m_pDispTrans As IDisplayTransformation
    Dim m_pScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' Last pointer position, recorded by OnMouseMove.
    ''' </summary>
    Dim X1 As Integer
    Dim Y1 As Integer
    Private m_bDrawing As Boolean

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' A Nothing hook leaves the enabled state untouched, and any hook that is not ArcMap's
            ' application disables the tool.
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = CType(hook, IMxApplication)
                    pEditor = EditorAccess.GetEditor
                    m_pEditorEvents = pEditor
                    ' Outside an edit session m_enbl is not recomputed, so a newly created tool
                    ' stays disabled until OnStartEditing runs the check.
                    If (pEditor.EditState) Then
                        m_enbl = GeoHelper.SetConnection(ResourceStrings.GetETString(4537))
                    End If

                    MyBase.m_enabled = m_enbl
                Else
                    MyBase.m_enabled = False
                End If
            End If
        Catch ex As Exception
            ' A failure here is only reported, and m_enbl keeps whatever it already held.
            Dim answer As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetETString(71))
        End Try
    End Sub

    ''' <summary>
    ''' ArcMap polls this property, so the tool follows the latest result of the editing handlers
    ''' rather than the m_enabled value set in OnCreate.
    ''' </summary>
    Public Overrides ReadOnly Property [Enabled]() As Boolean
        Get
            Return m_enbl
        End Get
    End Property

    Private Sub ETCogoSelectGetTraverse_OnUpdateState() Handles m_pEditorEvents.OnStartEditing
        Try
            ' A failed connection check disables the tool here, while the stop-editing
            ' handler below keeps the previous state on failure.
            m_enbl = GeoHelper.SetConnection(ResourceStrings.GetETString(4537))
        Catch ex As Exception
            m_enbl = False
            Dim answer As MsgBoxResult = MsgBox(ResourceStrings.GetETString(339) & Err.Number & ResourceStrings.GetETString(352) & _
                                           Err.Description & ResourceStrings.GetETString(357) & Err.Source & ResourceStrings.GetETString(4546))
        End Try
    End Sub

    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        Try
            m_enbl = GeoHelper.SetConnection(ResourceStrings.GetETString(4537))
        Catch ex As Exception
            Dim answer As MsgBoxResult = MsgBox(ResourceStrings.GetETString(339) & Err.Number & ResourceStrings.GetETString(352) & _
                                           Err.Description & ResourceStrings.GetETString(357) & Err.Source & ResourceStrings.GetETString(4629))
        End Try

    End Sub


    ''' <summary>
    ''' Fires for the focus map's draws once OnClick has subscribed, so pActiveView is already set
    ''' when this runs.
    ''' </summary>
    Private Sub ETCogoSelectGetTraverse_OnAfterDraw(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw

        Try
            ' m_refreshState is changed right after the refresh, so the next draw does not
            ' refresh again.
            If m_refreshState = ResourceStrings.GetETString(94) Then
                pActiveView.Refresh()
                m_refreshState = ResourceStrings.GetETString(101)
            End If
        Catch ex As Exception
            Dim answer As MsgBoxResult = MsgBox(ResourceStrings.GetETString(339) & Err.Number & ResourceStrings.GetETString(352) & _
                                            Err.Description & ResourceStrings.GetETString(357) & Err.Source & ResourceStrings.GetETString(4698))

        End Try
    End Sub


    Public Overrides Sub OnClick()
        Dim pApp As IApplication
        Dim pDoc As IMxDocument
        pApp = MapSession.MxApplication
        pDoc = pApp.Document
        ' The focus map is used as the active view, and AfterDraw reuses this stored view.
        pActiveView = pDoc.FocusMap
        m_pDispTrans = pActiveView.ScreenDisplay.DisplayTransformation
        ' Assigning the map to the WithEvents field subscribes AfterDraw; each click re-subscribes
        ' to whichever map is focused at that time.
        m_pActiveViewEvents = CType(pDoc.FocusMap, ESRI.ArcGIS.Carto.Map)

        m_pScreenDisplay = pActiveView.ScreenDisplay

    End Sub


    Public Overrides Function OnContextMenu(ByVal x As Integer, ByVal y As Integer) As Boolean
        ' Returning True tells ArcMap the tool handled the right-click, so no default context menu
        ' is shown.
        Return True
    End Function


    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim bolOK As Boolean
        Dim pActiveView As IActiveView
        Dim pEditLayers As IEditLayers
        Dim pEditor As IEditor
        Dim pEnv As IEnvelope
        Dim pRecLayer As IFeatureClass = Nothing
        Dim pRecCursor As IFeatureCursor = Nothing
        Dim pCurrentLayer As IFeatureLayer
        Dim pDataset As IGeoDataset
        Dim pSR As ISpatialReference
        Dim m_pMouseCursor As IMouseCursor
        Dim pMxDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pInvalidArea As IInvalidArea
        Dim pRubberBand As IRubberBand
        Try
            ' This local editor is cleared in Finally; the edit layers below come from the field
            ' set in OnCreate.
            pEditor = EditorAccess.GetEditor
            m_bDrawing = True

            Dim pApp As IApplication
            pApp = MapSession.MxApplication
            pMxDoc = pApp.Document
            pMap = pMxDoc.FocusMap

            Dim m_pSpatialRef As ISpatialReference

            m_pSpatialRef = pMap.SpatialReference
            pActiveView = pMap

            pEditLayers = Me.pEditor
            Dim pPnt As IPoint = pActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            pEnv = pPnt.Envelope
            ' With asRatio False the expansion is additive: a click at (100, 200) with tolerance 2
            ' gives a box from (98, 198) to (102, 202), turning the zero-size point envelope into
            ' a search area.
            pEnv.Expand(pMxDoc.SearchTolerance, pMxDoc.SearchTolerance, False)

            pEditLayers = Me.pEditor
            pCurrentLayer = pEditLayers.CurrentLayer
            pRecLayer = pCurrentLayer.FeatureClass
            pDataset = pRecLayer
            pSR = pDataset.SpatialReference

            ' The envelope is tagged with the map's spatial reference and projected into the
            ' feature class's reference, so the search still lines up when the layer and the map
            ' use different coordinate systems.
            pEnv.SpatialReference = m_pSpatialRef
            pEnv.Project(pSR)
            Dim result As Integer = GeoHelper.CountFeatures(pEnv, pRecLayer, pSR, ResourceStrings.GetETString(266))
            ' Zero hits and multiple hits both just beep, so the user must click where exactly one
            ' feature of the current layer lies within tolerance; Exit Sub still runs the Finally
            ' block.
            If result <> 1 Then
                Beep()
                Exit Sub
            End If
            ' Without the MapHandler form there is nowhere to show the results.
            If MapSession.MapHandler Is Nothing Then Exit Sub
            Dim txtIDCol As Integer
            Dim txtMeasCol As Integer

            ' A non-numeric entry falls back to column 2, and a decimal entry such as "3.6" is
            ' rounded to 4 by the implicit String to Integer conversion.
            If IsNumeric(MapSession.MapHandler.txtIDCol.Text) = True Then
                txtIDCol = MapSession.MapHandler.txtIDCol.Text
            Else
                txtIDCol = 2
            End If
            If IsNumeric(MapSession.MapHandler.txtMeasCol.Text) = True Then
                txtMeasCol = MapSession.MapHandler.txtMeasCol.Text
            Else
                txtMeasCol = 2
            End If
            ' The cursor uses the same envelope, class and spatial reference as the count above,
            ' plus an extra resource argument.
            pRecCursor = GeoHelper.GetFeatureCursor(pEnv, pRecLayer, pSR, ResourceStrings.GetETString(266), ResourceStrings.GetETString(474))
            Dim pRecordFeature1 As IFeature
            pRecordFeature1 = pRecCursor.NextFeature

            If Not pRecordFeature1 Is Nothing Then
                Dim pGeo As IGeometry
                pGeo = pRecordFeature1.ShapeCopy
                ' The traverse grid is emptied first, so no rows from a previous selection remain.
                MapSession.MapHandler.PFlexGrid.Rows.Clear()
                ' ShapeCopy passes a copy of the geometry, so GetTraverseInformation works on a
                ' clone rather than on the feature's own shape.
                bolOK = GeometryHelper.GetTraverseInformation(pGeo, txtIDCol, txtMeasCol)
                Call Assign_Data_ToDataGridview(pRecordFeature1)

                MapSession.MapHandler.lblFID.Text = ResourceStrings.GetETString(5664)
                MapSession.MapHandler.btnKnownTraverseShape.Enabled = True
                MapSession.MapHandler.btnAssignSelectedTraverse.Enabled = True
                MapSession.MapHandler.LabFid.Text = pRecordFeature1.OID.ToString

                ' The prompt label and the default button text are set only when no known traverse
                ' ID is entered or the button has no text; otherwise the existing entries are
                ' kept.
                If MapSession.MapHandler.txtKnownTraverseID.Text = "" Or _
                   MapSession.MapHandler.btnAssignSelectedTraverse.Text = "" Then
                    MapSession.MapHandler.lblAssignSelectedTraverse.Visible = True
                    MapSession.MapHandler.btnAssignSelectedTraverse.Text = ResourceStrings.GetETString(5673)
                End If
            End If
            ' Jumping out of the Try still runs Finally, which releases the COM objects.
            GoTo FinishUp
        Catch ex As Exception
            Dim answer As MsgBoxResult = MsgBox(ResourceStrings.GetETString(339) & Err.Number & ResourceStrings.GetETString(352) & _
                                          Err.Description & ResourceStrings.GetETString(357) & Err.Source & ResourceStrings.GetETString(4765))
        Finally
            ' Releasing the cursor frees its hold on the feature class data; the assignments that
            ' follow only clear locals, so the pEditor field keeps its editor.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pRecCursor)
            pEditor = Nothing
            pActiveView = Nothing
            pEnv = Nothing
            pRubberBand = Nothing
            pEditLayers = Nothing
            pCurrentLayer = Nothing
            pRecLayer = Nothing
            pSR = Nothing
            pInvalidArea = Nothing
            m_pMouseCursor = Nothing
            pDataset = Nothing

        End Try
FinishUp:
    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            ' Only the pointer position is recorded; nothing is drawn while the mouse moves.
            X1 = X
            Y1 = Y

        Catch ex As Exception
            Dim answer As MsgBoxResult = MsgBox(ResourceStrings.GetETString(339) & Err.Number & ResourceStrings.GetETString(352) & _
                                          Err.Description & ResourceStrings.GetETString(357) & Err.Source & ResourceStrings.GetETString(4808))
        End Try
    End Sub


    ''' <summary>
    ''' Runs on every button release: it looks up the named command bar, and if the item with the
    ''' resource UID is on it, deletes that item and refreshes the bar. Once the item is gone, later
    ''' releases find nothing and change nothing.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pDoc As IDocument
        Dim pcommandbar As ICommandBar
        Dim pUID As UID = New UID

        Try
            Dim pApp As IApplication
            pApp = MapSession.MxApplication
            pDoc = pApp.Document
            pcommandbar = pDoc.CommandBars.Find(ResourceStrings.GetETString(4867), False, False)
            If pcommandbar Is Nothing Then Exit Sub
            Dim pUID2 As IUID

            pUID2 = New UID
            pUID2.Value = ResourceStrings.GetETString(5690)
            Dim pCommandItem As ICommandItem = pcommandbar.Find(pUID2, False)
            If Not pCommandItem Is Nothing Then
                pCommandItem.Delete()
                CType(pcommandbar, ICommandItem).Refresh()
            End If
        Catch ex As Exception

            Dim Msg As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.GetETString(4959))
        End Try
    End Sub
    ''' <summary>
    ''' Fills the attribute grid from the feature: column 0 holds a field name, column 1 a checkbox,
    ''' and column 2 receives the value.
    ''' </summary>
    Private Sub Assign_Data_ToDataGridview(ByVal pACADFeature As IFeature)
        Try
            Dim i As Integer
            Dim m_strFieldsString As String
            i = 1

            ' Row 0 is skipped because the loop starts at row 1.
            For i = 1 To MapSession.MapHandler.PFlexGridAtt.RowCount - 1

                m_strFieldsString = MapSession.MapHandler.PFlexGridAtt.Rows(i).Cells(0).Value.ToString
                Dim q As Integer = pACADFeature.Fields.FindField(m_strFieldsString)
                ' A name that FindField cannot resolve returns -1 and leaves the row unchanged.
                If q <> -1 Then
                    Dim cellValue As DataGridViewCheckBoxCell = CType(MapSession.MapHandler.PFlexGridAtt.Rows(i).Cells(1), DataGridViewCheckBoxCell)
                    ' An unset checkbox value (Nothing) converts to False and is treated as
                    ' unchecked, which clears the value cell.
                    Dim boolValue As Boolean = CType(cellValue.Value, Boolean)
                    If boolValue = True Then

                        Dim s1 As String = pACADFeature.Value(q).ToString
                        ' DBNull values get a resource placeholder instead of the empty text that
                        ' ToString would give; other values are trimmed.
                        If Not IsDBNull(pACADFeature.Value(q)) Then
                            MapSession.MapHandler.PFlexGridAtt.Rows(i).Cells(2).Value = Trim(s1)
                        Else
                            MapSession.MapHandler.PFlexGridAtt.Rows(i).Cells(2).Value = ResourceStrings.GetETString(487)
                        End If
                    Else
                        MapSession.MapHandler.PFlexGridAtt.Rows(i).Cells(2).Value = ""
                    End If
                End If
            Next i
            ' Any exception ends the loop silently, so rows already written keep their new values
            ' and later rows keep their old ones.
            Exit Sub
        Catch ex As Exception

        End Try

    End Sub
End Class
End Namespace
