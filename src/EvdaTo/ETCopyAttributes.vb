' Implements an ArcMap tool that copies attribute values from features under the mouse into a
' floating AdminForm grid and pastes them onto features of another layer. A left click gathers the
' checked grid rows into a keyed collection and passes it, with a cursor over the target-layer
' features under the click, to GenFunRunner.ET_PasteAttributes. Any other button fills the grid's
' value column from the first source-layer feature under the click. Editor events keep the form's
' target combo box in step with the editor's current layer. The tool, the form and the paste
' runner share state through MapSession, and OnCreate must run first because it stores
' MapSession.MxApplication, which every later handler reads.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports Microsoft.Win32
Imports System.Windows.Forms.Cursor
Imports Support

Namespace EvdaTo
''' <summary>
''' ComClass and ProgId expose the tool to COM so ArcMap can create it once it is registered in the
''' command category.
''' </summary>
<ComClass(ETCopyAttributes.ClassId, ETCopyAttributes.InterfaceId, ETCopyAttributes.EventsId), _
 ProgId("RenveTia10.ETCopyAttributes")> _
Public NotInheritable Class ETCopyAttributes
    Inherits BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' These three GUIDs are bound to the class by the ComClass attribute, so changing any of them
    ''' breaks the existing COM registration.
    ''' </summary>
    Public Const ClassId As String = "a6a64f44-ebe8-40fb-8ce5-f6873a9ace2a"
    Public Const InterfaceId As String = "27c4cde5-962a-4390-8cbb-5e19322a9227"
    Public Const EventsId As String = "4a184e2e-293d-43ad-8f18-47400bbb3310"
#End Region

#Region "Class Constructor"
    Public Sub New()
        MyBase.New()

        ' Caption, message, tooltip and name all come from the numbered resource table, so the
        ' texts can change without changing code.
        MyBase.m_category = ResourceStrings.GetString(71)
        MyBase.m_caption = ResourceStrings.GetString(578)
        MyBase.m_message = ResourceStrings.GetString(578)
        MyBase.m_toolTip = ResourceStrings.GetString(649)
        MyBase.m_name = ResourceStrings.GetString(1113)
        MyBase.m_helpID = 1039
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.drop_att
        ' If the cursor image cannot be loaded, the error is swallowed and the tool keeps the base
        ' class's cursor.
        Try
            Dim ImageStream As New IO.MemoryStream(ImageResources.sel_new1)
            m_cursor = New System.Windows.Forms.Cursor(ImageStream)
        Catch Ex As Exception
        End Try

    End Sub
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string produce literal braces, giving a key of the form
        ' HKEY_CLASSES_ROOT\CLSID\{guid}, where guid is the type's GUID (ClassId for this class).
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

#Region "Command specific vars"
    ''' <summary>
    ''' Set in OnCreate to the editor extension. m_pEditorEvents holds the same object cast to the
    ''' Editor class, so the Handles clauses below receive its start, stop and current-layer events.
    ''' </summary>
    Private m_pEditor As IEditor

    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' Reassigned on every OnClick to the current focus map, so AfterDraw is always wired to the
    ''' map that was in focus when the tool was last picked.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map

    Dim m_bEnabled As Boolean
    Dim m_sAction As String

    Dim m_pActiveView As IActiveView
    Dim m_pDisplayTrans As IDisplayTransformation
    Dim m_pScreenDisplay As IScreenDisplay

    ''' <summary>
    ''' Last mouse position in screen pixels, written by OnMouseMove and read by OnKeyUp. Both are 0
    ''' until the mouse first moves over the map.
    ''' </summary>
    Dim m_lX As Integer
    Dim m_lY As Integer

    Dim m_bFlag As Boolean
    Dim m_pPoint As IPoint
    Dim m_pStatusBar As IStatusBar

    Dim m_pEnvelope As IEnvelope

    Dim m_lCount As Long
    Dim m_bBusy As Boolean
#End Region

#Region "Overriden Class Methods"
    '''<summary>Occurs when this command is created</summary>
    '''<param name="hook">Instance of the application</param>
    '''<remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = DirectCast(hook, IMxApplication)
                    m_pEditor = EditorAccess.FindExtension()
                    m_pEditorEvents = CType(m_pEditor, Editor)

                    ' The chained comparison evaluates as EditState = esriStateEditing, so the
                    ' license check runs only while an edit session is open. The Enabled getter
                    ' later overwrites m_bEnabled through GetFocusMap.
                    If m_pEditor.EditState = esriEditState.esriStateEditing = True Then m_bEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(64))
                Else
                    MyBase.m_enabled = False
                End If
            End If
        Catch ex As Exception
            ' Any failure, for example when no editor extension is found, is reported in a message
            ' box rather than thrown back to ArcMap.
            MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try


    End Sub

    '''<summary>Occurs when this command is deactivated</summary>
    Public Overrides Function Deactivate() As Boolean
        ' Returning True lets the framework switch away from this tool at any time.
        Return True
    End Function

    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        ' Returning True tells ArcMap the right click is handled, so no default context menu
        ' appears. Right clicks then reach OnMouseDown and take the read-values branch.
        Return True
    End Function

    '''<summary>Disable command if there are no feature layers </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' Enabled is queried often by the framework. Each query rescans the focus map, so the
            ' tool turns on as soon as a feature layer is added and off when none is left.
            Call GetFocusMap()
            Return m_bEnabled
        End Get
    End Property

    '''<summary>Occurs when the Command is selected from the menu/toolbar</summary>
    Public Overrides Sub OnClick()

        Dim pApp As IApplication
        Dim pDoc As IMxDocument

        pApp = MapSession.MxApplication

        pDoc = pApp.Document

        Try
            ' These display objects are cached only here, and OnMouseDown and OnKeyUp depend on
            ' them. Clicking on the map before the tool has been picked therefore fails and is
            ' reported by their Catch blocks.
            m_pActiveView = pDoc.FocusMap
            m_pDisplayTrans = m_pActiveView.ScreenDisplay.DisplayTransformation
            m_pActiveViewEvents = CType(pDoc.FocusMap, Map)
            m_pScreenDisplay = m_pActiveView.ScreenDisplay

            m_pStatusBar = pApp.StatusBar

            m_lCount = 0
            m_bBusy = False

            ' The form is created only when none exists. A form that exists but is hidden is
            ' reshown by ShowPopup on the next mouse down.
            If MapSession.ExtentHandler Is Nothing Then
                MapSession.ExtentHandler = New AdminForm
                With MapSession.ExtentHandler
                    .AppDisplay = MapSession.MxApplication.Display
                    .MxDocument = pDoc
                    .Show()
                End With
            End If

        Catch : Finally

            ' Finally runs on every path. The document is not released, since the AdminForm
            ' keeps using it.
            pDoc = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' On start of editing, the target combo box is set to the editor's current layer and locked,
    ''' so pastes go to the layer being edited.
    ''' </summary>
    Private Sub GetActiveLayer() Handles m_pEditorEvents.OnStartEditing
        Try
            Dim pEditor As IEditor = EditorAccess.FindExtension()

            Dim plyr As IEditLayers
            Dim sLayerName As String

            If pEditor.EditState = esriEditState.esriStateEditing Then

                plyr = pEditor
                ' With no current edit layer, the combo box is left as it is.
                If Not plyr.CurrentLayer Is Nothing Then
                    sLayerName = plyr.CurrentLayer.Name
                    If Not MapSession.ExtentHandler Is Nothing Then
                        MapSession.ExtentHandler.TargetComboBox.Enabled = False
                        MapSession.ExtentHandler.TargetComboBox.Text = sLayerName
                    End If
                End If

            End If
        Catch
            ' Errors are swallowed, so a failure here never interrupts the editor's start-editing
            ' event.
            Exit Try
        End Try
    End Sub

    ''' <summary>
    ''' Same update as GetActiveLayer but run on every change of current layer, and without checking
    ''' the edit state.
    ''' </summary>
    Private Sub GetCurrentLayer() Handles m_pEditorEvents.OnCurrentLayerChanged
        Try
            Dim pEditor As IEditor = EditorAccess.FindExtension()
            Dim plyr As IEditLayers = pEditor
            Dim sLayerName As String

            If Not plyr.CurrentLayer Is Nothing Then


                sLayerName = plyr.CurrentLayer.Name
                If Not MapSession.ExtentHandler Is Nothing Then
                    MapSession.ExtentHandler.TargetComboBox.Enabled = False
                    MapSession.ExtentHandler.TargetComboBox.Text = sLayerName
                End If


            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' On stop editing, the lock set by the start and change handlers is removed, the target is
    ''' cleared for the user to pick, and the form switches to its second tab (index 1).
    ''' </summary>
    Private Sub UnCheckAll() Handles m_pEditorEvents.OnStopEditing
        Try

            If Not MapSession.ExtentHandler Is Nothing Then
                MapSession.ExtentHandler.TargetComboBox.Text = String.Empty
                MapSession.ExtentHandler.TargetComboBox.Enabled = True
                MapSession.ExtentHandler.MainTabControl.SelectedIndex = 1

            End If
        Catch : End Try
    End Sub

    Private Sub pActiveViewEvents_AfterDraw(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try

            ' The Refresh call triggers another draw. Changing m_sAction straight after keeps the
            ' next AfterDraw from refreshing again, as long as resources 94 and 101 hold different
            ' strings.
            If m_sAction = ResourceStrings.GetString(94) Then
                m_pActiveView.Refresh()
                m_sAction = ResourceStrings.GetString(101)
            End If

        Catch : End Try

    End Sub

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim oMessageBox As New ChoiceWithOptionsDialog
        Try
            Dim pEnv As IEnvelope

            ' Uses the last position recorded by OnMouseMove and the transformation cached in
            ' OnClick.
            Dim pt As IPoint = m_pDisplayTrans.ToMapPoint(m_lX, m_lY)

            pEnv = pt.Envelope
            pEnv.Expand(1.1, 1.1, True)

        Catch ex As Exception

            Dim strError As MsgBoxResult
            strError = MsgBox(Err.Description & "OnKeyUp", , Nothing)

        End Try
    End Sub


    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    '''<summary>Occurs when this command is clicked</summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, _
      ByVal X As Integer, ByVal Y As Integer)

        ' Get the current view 
        Dim psFeatureLayer1 As IFeatureLayer
        Dim psFeatureLayer2 As IFeatureLayer
        Dim pFeatureClass As IFeatureClass
        Dim pGeoDataset As IGeoDataset
        Dim pSpatialReference As ISpatialReference
        Dim penv As IEnvelope
        Dim pFuente As IFeatureClass
        Dim pGSet As IGeoDataset
        Dim pSpatialRefFuente As ISpatialReference
        Dim psref As ISpatialReference
        Dim pMxDocument As IMxDocument = Nothing
        Dim fTol As Double
        Dim pFMapas As IFeatureCursor = Nothing

        Dim pSMap As IMap = Nothing
        Dim pActiveView As IActiveView

        Dim ppApp As IApplication
        Dim layeredit As Boolean
        Dim bPegado As Boolean
        Dim bOperacionAbierta As Boolean = False

        Dim gswinvArea As IInvalidArea

        Try
            ' The click pixel is converted to map coordinates through the screen display cached in
            ' OnClick.
            Dim pt As IPoint = m_pScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            ' Showing or recreating the form first ensures ExtentHandler exists before its combo
            ' boxes and grid are read below.
            ShowPopup(pt)

            ''inicializo el objeto que me hace la transferencia de datos, de otra manera no puedo esribir en la tabla
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass

            ppApp = MapSession.MxApplication
            pMxDocument = ppApp.Document
            fTol = pMxDocument.SearchTolerance
            ' The point's zero-size envelope is grown by the document's search tolerance into a
            ' small search box around the click.
            penv = pt.Envelope
            penv.Expand(fTol, fTol, False)
            pSMap = pMxDocument.FocusMap
            pActiveView = pSMap
            psref = pSMap.SpatialReference

            ' Both layers are looked up by the names shown in the form for either button. A
            ' missing source or target layer shows a message and ends the click with nothing read
            ' or written.
            psFeatureLayer2 = GeoHelper.ETGetLayerByName(MapSession.ExtentHandler.SourceComboBox.Text)


            If psFeatureLayer2 Is Nothing Then
                Dim valorAlert As MsgBoxResult
                valorAlert = MsgBox(ResourceStrings.GetString(121), , Nothing)
                Exit Sub
            End If

            pFuente = psFeatureLayer2.FeatureClass
            pGSet = psFeatureLayer2
            pSpatialRefFuente = pGSet.SpatialReference

            psFeatureLayer1 = GeoHelper.ETGetLayerByName(MapSession.ExtentHandler.TargetComboBox.Text)
            If psFeatureLayer1 Is Nothing Then
                Dim valorAlert As MsgBoxResult
                valorAlert = MsgBox(ResourceStrings.GetString(166), , Nothing)
                Exit Sub
            End If

            pFeatureClass = psFeatureLayer1.FeatureClass
            pGeoDataset = psFeatureLayer1
            pSpatialReference = pGeoDataset.SpatialReference

            ' Button 1 is the left button, which pastes. Every other button reads source values
            ' into the grid.
            If Button = 1 Then

                Dim Capas_DES As Object

                ' DatosGrilla returns Nothing only when an error occurred. A grid with no usable
                ' rows still returns an empty collection, and the paste goes ahead.
                Capas_DES = DatosGrilla()
                If Capas_DES Is Nothing Then
                    Dim valorAlert As MsgBoxResult
                    valorAlert = MsgBox(ResourceStrings.GetString(211), , Nothing)
                    Exit Sub
                End If

                ' The envelope is first tagged with the map's spatial reference so that Project
                ' can convert it into the source layer's coordinate system.
                penv.SpatialReference = psref
                penv.Project(pSpatialRefFuente)

                'valida si la capa tiene elementos en su interior

                Dim bmasFeat As Integer
                bmasFeat = GeoHelper.CountFeatures(penv, pFeatureClass, pSpatialReference, ResourceStrings.GetString(266))

                ' No target feature under the click: the tool beeps and leaves before any edit
                ' operation is opened, so nothing needs aborting.
                If bmasFeat = 0 Then
                    Beep()
                    Exit Sub
                End If
                'traer un row cursor con el feature actual. el último parámetro es un nombre para identificarlo
                pFMapas = GeoHelper.GetFeatureCursor(penv, pFeatureClass, pSpatialReference, ResourceStrings.GetString(266), "Mapas")


                Dim pWorkspaceEdit As IEditor = EditorAccess.FindExtension()
                ' The invalid area collects the screen regions touched during the paste. They are
                ' redrawn together at the end, in all screen caches.
                gswinvArea = New InvalidAreaClass

                gswinvArea.Display = pActiveView.ScreenDisplay


                ' A paste is undoable only when an edit session is active and the editor reports
                ' psFeatureLayer1 as editable. The same flag is passed to ET_PasteAttributes.
                If pWorkspaceEdit.EditState = esriEditState.esriStateEditing Then
                    Dim pLayer As IEditLayers = pWorkspaceEdit
                    If pLayer.IsEditable(psFeatureLayer1) Then
                        layeredit = True
                    Else
                        layeredit = False
                    End If
                Else


                    layeredit = False


                End If

                If layeredit Then
                    pWorkspaceEdit.StartOperation()
                    ' This flag records an open operation so the Catch block can abort it if the
                    ' paste throws before StopOperation.
                    bOperacionAbierta = True
                End If

                bPegado = MapSession.GenFunRunner.ET_PasteAttributes(psFeatureLayer1, pFMapas, gswinvArea, Capas_DES, layeredit, CType(MapSession.MxApplication, AppRef))
                If layeredit Then
                    ' Closing the operation under resource 300's label makes the whole paste one
                    ' undo step. The open attribute table for the layer is then refreshed to show
                    ' the new values.
                    pWorkspaceEdit.StopOperation(ResourceStrings.GetString(300))
                    bOperacionAbierta = False
                    TableRefresher.ET_RefreshTable(psFeatureLayer1)
                End If
                gswinvArea.Invalidate(esriScreenCache.esriAllScreenCaches)


            Else

                ' The non-left branch passes the envelope without reprojecting it, together with
                ' the source class and the source spatial reference.
                MostrarDatos(penv, pFuente, pSpatialRefFuente, pFeatureClass)

            End If


        Catch ex As Exception
            ' Aborting here rolls back any partial edits inside the open operation, so no
            ' operation is left dangling after a failure.
            If bOperacionAbierta Then EditorAccess.FindExtension().AbortOperation()
            Dim strError As MsgBoxResult
            strError = MsgBox(ResourceStrings.GetString(339) & Err.Number() & ResourceStrings.GetString(352) & Err.Description() & ResourceStrings.GetString(357) & Err.Source() & ResourceStrings.GetString(368), , Nothing)
        Finally
            ' Finally also runs on the Exit Sub paths above, so the document reference is released
            ' on every outcome.
            MapHelpers.ETReleaseObject(pMxDocument)
            MapHelpers.ETReleaseObject(pFMapas)
        End Try

    End Sub

    '''<summary>Occurs when this command is clicked and the mouse moves</summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, _
      ByVal X As Integer, ByVal Y As Integer)
        Try

            ' Only the position is stored. The tool does nothing else on mouse move.
            m_lX = X
            m_lY = Y
        Catch ex As Exception

            Dim strError As MsgBoxResult
            strError = MsgBox(ResourceStrings.GetString(339) & Err.Number() & ResourceStrings.GetString(352) & Err.Description() & ResourceStrings.GetString(357) & Err.Source() & ResourceStrings.GetString(443), , Nothing)

        End Try
    End Sub

    '''<summary>Occurs when this command is clicked and the mouse button is released</summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, _
      ByVal X As Integer, ByVal Y As Integer)

    End Sub

    '''<summary>Occurs when this command is clicked and is refreshed</summary>
    '''<param name="hDC">A handle to a device context.</param>
    '''<remarks></remarks>
    Public Overrides Sub Refresh(ByVal hDC As Integer)

    End Sub

    Public Overrides Sub OnDblClick()
        ' inherited method to handle double clicks if needed
    End Sub
#End Region

#Region "Subs or Arguments"
    'Muestra el cuadro de dialogo o panel flotante
    Private Sub ShowPopup(ByVal p As IPoint)

        Dim ppApp As IApplication
        Dim pMxDocument As IMxDocument

        ppApp = MapSession.MxApplication
        pMxDocument = ppApp.Document
        Try
            Dim blnNuevoDialogo As Boolean
            ' A missing form is created, and a hidden one is set up again. In both cases it gets
            ' the current document, display and click point before Show. A visible form is left
            ' unchanged, including its ClickPoint.
            If MapSession.ExtentHandler Is Nothing Then
                MapSession.ExtentHandler = New AdminForm
                blnNuevoDialogo = True
            ElseIf MapSession.ExtentHandler.Visible = False Then
                blnNuevoDialogo = True
            Else
                blnNuevoDialogo = False
            End If

            If blnNuevoDialogo Then

                With MapSession.ExtentHandler
                    .MxDocument = pMxDocument
                    .AppDisplay = MapSession.MxApplication.Display
                    .ClickPoint = p
                    .Show()
                End With
            End If

        Catch
            ' The document reference is released only when an error occurs.
            MapHelpers.ETReleaseObject(pMxDocument)
        End Try

    End Sub
    Private Sub MostrarDatos(ByVal env As IEnvelope, ByVal pFuente As IFeatureClass, ByVal psref As ISpatialReference, ByVal capa_ref As IFeatureClass)

        Try

            Dim pFCables As IFeatureCursor
            Dim pFeat_Cables As IFeature
            Dim pControlHDatosCapa As DataGridViewCheckBoxCell
            Dim pDatoToddUpd As String
            Dim pCampoValor As Object
            Dim camp As Integer
            Dim j As Integer

            ' Only the first source feature inside the envelope is used. The cursor is released at
            ' once, while the fetched feature stays usable.
            pFCables = GeoHelper.GetFeatureCursor(env, pFuente, psref, ResourceStrings.GetString(266), ResourceStrings.GetString(474))
            pFeat_Cables = pFCables.NextFeature
            MapHelpers.ETReleaseObject(pFCables)

            If Not pFeat_Cables Is Nothing Then

                ' Grid columns used: 0 holds the source field name, 2 the checkbox, 3 the value. A
                ' row whose field is missing from the source (FindField returns -1) is left
                ' untouched.
                For j = 0 To MapSession.ExtentHandler.AttributeGrid.RowCount - 1

                    ' An empty column 0 cell makes ToString throw. The Catch below then stops the
                    ' loop and shows the error.
                    pDatoToddUpd = MapSession.ExtentHandler.AttributeGrid.Rows.Item(j).Cells.Item(0).Value.ToString
                    camp = pFeat_Cables.Fields.FindField(pDatoToddUpd)

                    If Not camp = -1 Then
                        pControlHDatosCapa = MapSession.ExtentHandler.AttributeGrid.Rows.Item(j).Cells.Item(2)
                        Dim checked As Boolean = pControlHDatosCapa.Value

                        ' Example: a checked row for field NAME with source value "  Main St  "
                        ' gets "Main St" in column 3. A null value shows resource 487's text, and
                        ' an unchecked row is cleared to an empty string.
                        If checked Then
                            pCampoValor = pFeat_Cables.Value(camp)

                            ' le paso el valor del campo construido a la cuadricula del form 2

                            If Not pCampoValor Is DBNull.Value Then
                                MapSession.ExtentHandler.AttributeGrid.Rows.Item(j).Cells.Item(3).Value = Trim(pCampoValor.ToString)

                            Else

                                MapSession.ExtentHandler.AttributeGrid.Rows.Item(j).Cells.Item(3).Value = ResourceStrings.GetString(487)
                            End If

                        Else
                            MapSession.ExtentHandler.AttributeGrid.Rows.Item(j).Cells.Item(3).Value = ""
                        End If
                    End If
                Next
            End If
            ' RefreshEdit puts back the stored value of a cell still in edit mode, discarding any
            ' typing that has not been committed.
            MapSession.ExtentHandler.AttributeGrid.RefreshEdit()


        Catch ex As Exception
            Dim strError As MsgBoxResult
            strError = MsgBox(Err.Description & ResourceStrings.GetString(500), , Nothing)

        End Try

    End Sub
    Private Function DatosGrilla() As Object
        Dim pControlHDatosCapa As DataGridViewCheckBoxCell

        ' A late-bound COM object whose ProgID is resource 517. Below it is used only through
        ' Add(key, value) and the member named by resource 558.
        DatosGrilla = CreateObject(ResourceStrings.GetString(517))

        Try
            Dim bWinfo As Boolean
            Dim sTodd As String
            Dim sTodd_aud As String

            Dim i As Integer

            ' Discarding the in-progress edit first means the loop reads only committed cell
            ' values. The returned Boolean is not used.
            bWinfo = MapSession.ExtentHandler.AttributeGrid.RefreshEdit()

            For i = 0 To MapSession.ExtentHandler.AttributeGrid.RowCount - 1
                pControlHDatosCapa = MapSession.ExtentHandler.AttributeGrid.Rows.Item(i).Cells.Item(2)
                ' A checkbox whose value is Nothing converts to False, so an untouched row counts
                ' as unchecked.
                If pControlHDatosCapa.Value Then
                    ' A row contributes only when both column 1 (the key) and column 3 (the value)
                    ' are set, and the key is taken from column 1, not the source-field column 0.
                    If Not MapSession.ExtentHandler.AttributeGrid.Rows.Item(i).Cells.Item(1).Value Is Nothing Then

                        'capturo el valor del nombre del campo tipo
                        sTodd = MapSession.ExtentHandler.AttributeGrid.Rows.Item(i).Cells.Item(1).Value.ToString
                        If Not MapSession.ExtentHandler.AttributeGrid.Rows.Item(i).Cells.Item(3).Value Is Nothing Then
                            ' capturo el valor del campo con el cual voy a buscar en otra capa el valor del campo de sTodd
                            sTodd_aud = MapSession.ExtentHandler.AttributeGrid.Rows.Item(i).Cells.Item(3).Value.ToString

                            ' seteo unos valores en el objeto DatosGrilla en tiempo de ejecucion 
                            If Not CallByName(DatosGrilla, ResourceStrings.GetString(558), CallType.Get, sTodd) Then
                                ' A pair is added only when the late-bound member named by
                                ' resource 558 returns False for the key.
                                If Not sTodd_aud Is String.Empty Then DatosGrilla.Add(sTodd, sTodd_aud)
                            End If

                        End If
                    End If

                End If
            Next
        Catch ex As Exception
            Dim strError As MsgBoxResult
            strError = MsgBox(Err.Description, , Nothing)
            ' On any failure the partly filled collection is dropped, and OnMouseDown then reports
            ' resource 211 and stops.
            DatosGrilla = Nothing
        End Try


    End Function
    Private Sub GetFocusMap()
        Dim i As Integer
        Dim pApp As IApplication
        Dim pLayer As ILayer
        Dim pFM1 As IMap

        Dim pMxDoc As IMxDocument
        pApp = MapSession.MxApplication
        pMxDoc = pApp.Document
        pFM1 = pMxDoc.FocusMap
        Try

            ' Resetting first means an empty focus map, or one with only non-feature top-level
            ' layers, leaves the tool disabled.
            m_bEnabled = False

            ' Only top-level layers are checked, so feature layers nested inside group layers are
            ' not found. The scan stops at the first feature layer.
            For i = 0 To pFM1.LayerCount - 1
                pLayer = pFM1.Layer(i)
                If TypeOf pLayer Is IFeatureLayer Then
                    m_bEnabled = True
                    Exit For
                End If

            Next
        Catch : Finally

            ' The document reference is released on every path, including when reading the map
            ' fails.
            MapHelpers.ETReleaseObject(pMxDoc)

        End Try

    End Sub
#End Region

End Class
End Namespace
