' An ArcMap editing tool lets the user drag a rectangle over the editor's current layer and passes
' the features found there, with two stored integer parameters, to GenFunRunner.ET_SmoothRun
' inside one edit operation. OnCreate and the editor start and stop handlers decide whether the
' tool is enabled. OnClick stores the active view and display transformation and hooks the map's
' AfterDraw event. OnMouseMove records the pointer, and OnKeyUp uses that position and the stored
' transformation, so OnClick must run first. The S key and the per-click prompt in OnMouseDown
' both edit and save the shared BSmoothness and BFreedom settings.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports System.IO
Imports System.Runtime.InteropServices
Imports Support
Imports Support.ResourceStrings

Namespace EvdaTo
''' <summary>
''' The COM class, interface and events identifiers come from the three constants below, and the
''' ProgId is the name the tool is registered under.
''' </summary>
<ComClass(ETSmoothBSpline.ClassId, ETSmoothBSpline.InterfaceId, ETSmoothBSpline.EventsId), _
  ProgId("RenveTia10.ETSmoothBSpline")> _
Public NotInheritable Class ETSmoothBSpline
    Inherits BaseTool

    Public Const ClassId As String = "cd119de2-a3f3-4776-a15b-ecf08683ad49"
    Public Const InterfaceId As String = "b37e3e36-5056-433d-b52e-e3ef6a9e608d"
    Public Const EventsId As String = "7a1e95c2-e7c1-405a-b12e-55dad00d7fc9"

    ''' <summary>
    ''' Each constructed instance is added under a lock as a weak reference, so the shared list does
    ''' not keep tools alive.
    ''' </summary>
    Private Shared g_instances As New List(Of WeakReference)
    Public Sub New()
        SyncLock g_instances
            g_instances.Add(New WeakReference(Me))
        End SyncLock

        MyBase.m_category = ETMsg(71)
        MyBase.m_caption = ETMsg(15123)
        MyBase.m_message = ETMsg(53470)
        MyBase.m_toolTip = ETMsg(53618)
        MyBase.m_name = ETMsg(53878)
        MyBase.m_helpID = 1010
        MyBase.m_helpFile = MapSession.HelpFilePath

        MyBase.m_bitmap = ImageResources.bSpline7

        ' If the cursor resource cannot be loaded, the error is swallowed and m_cursor stays
        ' unset.
        Try
            Dim memoryStream As New IO.MemoryStream(ImageResources.Select_Rect_ET)
            m_cursor = New System.Windows.Forms.Cursor(memoryStream)
        Catch ex As Exception
        End Try

    End Sub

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
        ' The registry key is built by inserting the type's GUID into a message template, and
        ' unregistration builds the same key, so both calls act on one entry.
        Dim sKey As String = String.Format(ETMsg(1), registerType.GUID)
        MxCommands.Register(sKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format(ETMsg(1), registerType.GUID)
        MxCommands.Unregister(sKey)
    End Sub

    Private m_pEditor As IEditor

    Private Property EditorEvents() As Editor
        Get
            Return m_pEditorEvents
        End Get
        Set(ByVal value As Editor)
            m_pEditorEvents = value
        End Set
    End Property

    ''' <summary>
    ''' This is the WithEvents field behind EditorEvents; assigning through that property attaches
    ''' the OnStartEditing and OnStopEditing handlers below.
    ''' </summary>
    Friend WithEvents m_pEditorEvents As Editor
    Friend WithEvents m_pActiveViewEvents As Map

    Private Property MapEvents() As Map
        Get
            Return m_pActiveViewEvents
        End Get
        Set(ByVal value As Map)
            m_pActiveViewEvents = value
        End Set
    End Property
    ''' <summary>
    ''' The value starts False and becomes True only after an extension check passes, and the
    ''' Enabled property returns it directly.
    ''' </summary>
    Private Enabled_BT As Boolean

    ''' <summary>
    ''' When Update_Map sees this flag equal to ETMsg(94) after a draw, it refreshes the view once
    ''' and then resets the flag so the refresh's own redraw does not repeat it.
    ''' </summary>
    Dim Sinais_Desenho As String
    Dim m_pActiveView As IActiveView
    Dim m_pDisplayTransformation As IDisplayTransformation
    Dim m_pScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' Pointer position in device units, taken from OnMouseMove; OnKeyUp converts it to map
    ''' coordinates to place the parameter prompt.
    ''' </summary>
    Dim mouse_x As Integer
    Dim mouse_y As Integer
    Dim isdrawing As Boolean

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If hook Is Nothing Then Exit Sub

            If TypeOf hook Is IMxApplication Then

                MapSession.MxApplication = hook

                m_pEditor = EditorAccess.GetEditor()
                EditorEvents = m_pEditor

                ' The extension is checked only if editing is already under way; otherwise
                ' Enabled_BT keeps its value until OnStartEditing fires.
                If m_pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                    Enabled_BT = GeoHelper.CheckExtension(ETMsg(3078))
                End If

                MyBase.m_enabled = Enabled_BT
            Else
                MyBase.m_enabled = False
            End If

        Catch
            Dim av As MsgBoxResult
            av = MsgBox(Err.Description, MsgBoxStyle.OkOnly, ETMsg(71))
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return Enabled_BT
        End Get
    End Property

    ''' <summary>
    ''' When editing starts, the extension is checked again, and any failure leaves the tool
    ''' disabled.
    ''' </summary>
    Private Sub Se_Altera() Handles m_pEditorEvents.OnStartEditing
        Try
            Enabled_BT = GeoHelper.CheckExtension(ETMsg(3078))
        Catch
            Enabled_BT = False
            Dim av As MsgBoxResult
            av = MsgBox(ETMsg(339) & Err.Number & ETMsg(352) & Err.Description & ETMsg(357) & Err.Source & _
                        ETMsg(4546), MsgBoxStyle.OkOnly)
        End Try
    End Sub

    ''' <summary>
    ''' When editing stops, the same check runs; if it throws, Enabled_BT keeps its previous value
    ''' instead of being set to False.
    ''' </summary>
    Private Sub Ep_Altera() Handles m_pEditorEvents.OnStopEditing
        Try
            Enabled_BT = GeoHelper.CheckExtension(ETMsg(3078))
        Catch
            Dim av As MsgBoxResult
            av = MsgBox(ETMsg(339) & Err.Number & ETMsg(352) & Err.Description & ETMsg(357) & Err.Source & _
                        ETMsg(4629), MsgBoxStyle.OkOnly)
        End Try
    End Sub

    Private Sub Update_Map(ByVal display As IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            '--------- Upadate na área do desenho, de seguida
            If Sinais_Desenho = ETMsg(94) Then 'Se os dados alteraram confirmado
                ' Refresh causes another draw, which raises AfterDraw again; the reset on the next
                ' line stops that from repeating.
                m_pActiveView.Refresh()
                Sinais_Desenho = ETMsg(101)
            End If
        Catch
            MsgBox(ETMsg(339) & Err.Number & ETMsg(352) & Err.Description & ETMsg(357) & Err.Source & _
                   ETMsg(4698))
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Dim App As IApplication
        Dim Doc As IMxDocument
        App = MapSession.MxApplication
        Doc = App.Document
        m_pActiveView = Doc.FocusMap
        ' OnKeyUp needs m_pDisplayTransformation from this method. A key press before the first click throws and ends
        ' in the catch message.
        m_pDisplayTransformation = m_pActiveView.ScreenDisplay.DisplayTransformation
        ' Assigning the focus map through MapEvents attaches the Update_Map handler to its
        ' AfterDraw event.
        MapEvents = Doc.FocusMap
        m_pScreenDisplay = m_pActiveView.ScreenDisplay
    End Sub

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Try

            Dim envelope As IEnvelope
            ' This throws if OnClick has not run yet, because m_pDisplayTransformation is still
            ' Nothing.
            Dim pPoint As IPoint = m_pDisplayTransformation.ToMapPoint(mouse_x, mouse_y)
            envelope = pPoint.Envelope
            envelope.Expand(1.1, 1.1, True)

            ' Only the S key opens the prompt; any other key builds the envelope and returns.
            If keyCode = Keys.S Then 'S-Alterar Parametros de Suavizacao
                Dim B_Smoothness As Short = SettingsAccessor.Settings.BSmoothness
                Dim B_Freedom As Short = SettingsAccessor.Settings.BFreedom

                Dim oInput As New ComboPromptForm
                ' The prompt opens with the saved values and the ranges 2–20 and 3–10, and it
                ' returns both values in one string joined by the ETMsg(14865) separator.
                Dim Smoot As String = oInput.getModalResult(ETMsg(15039), CStr(B_Smoothness), CStr(B_Freedom), _
                        ETMsg(14829), ETMsg(15056), 2, 20, 3, 10, envelope)
                ' If the first part is not numeric, a message is shown and the method exits
                ' without saving. A numeric value too big for a Short, such as 40000, throws and
                ' ends in the catch.
                If IsNumeric(Split(Smoot, ETMsg(14865))(0)) Then
                    B_Smoothness = Split(Smoot, ETMsg(14865))(0)
                Else
                    MsgBox(ETMsg(12404))
                    Exit Sub
                End If
                ' Values outside the range are replaced by 5, not clamped, so 25 and 1 both become
                ' 5.
                If B_Smoothness < 2 Or B_Smoothness > 20 Then B_Smoothness = 5
                ' If the result has no separator, index 1 does not exist; the call throws and the
                ' catch shows the message.
                If IsNumeric(Split(Smoot, ETMsg(14865))(1)) Then
                    B_Freedom = Split(Smoot, ETMsg(14865))(1)
                Else
                    MsgBox(ETMsg(12404))
                    Exit Sub
                End If
                If B_Freedom < 3 Or B_Freedom > 10 Then B_Freedom = 5


                ' The settings are written and saved only after both values pass the numeric
                ' checks.
                SettingsAccessor.Settings.BSmoothness = B_Smoothness
                SettingsAccessor.Settings.BFreedom = B_Freedom
                SettingsAccessor.Settings.Save()

            End If
        Catch
            MsgBox(Err.Description & ETMsg(106))
        End Try

    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim Doc As IMxDocument = Nothing
        Dim MAP As IMap = Nothing
        Dim FCl As IFeatureClass
        Dim GDs As IGeoDataset
        Dim SpR As ISpatialReference
        Dim MapSpR As ISpatialReference
        Dim FCr As IFeatureCursor = Nothing
        Dim FLy As IFeatureLayer
        Dim Area As IInvalidArea
        Dim AAV As IActiveView
        Dim Editor As IEditor
        Dim Envelope As IEnvelope
        Dim IsForward As Boolean
        Dim SketchForward As Boolean
        Dim MCsr As IMouseCursor
        Dim Spss As Integer
        Dim BSmoothness As Short
        Dim BFreedom As Short
        Dim BParEach As Boolean
        Dim App As IApplication
        Dim EEdt As IEditLayers
        Dim RBd As IRubberBand
        Dim Area1 As IArea
        Dim oInput As ComboPromptForm
        Dim OpStarted As Boolean = False

        Try
            ' The runner is created once and kept in MapSession for later clicks.
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            Editor = EditorAccess.GetEditor()

            isdrawing = True

            SketchForward = MapHelpers.IsEditForward(Editor)

            App = MapSession.MxApplication
            Doc = App.Document
            MAP = Doc.FocusMap
            MapSpR = MAP.SpatialReference
            AAV = MAP
            EEdt = Editor
            RBd = New RubberEnvelopeClass
            ' TrackNew lets the user drag a rectangle on the screen display and returns it in map
            ' coordinates; a cancelled drag gives Nothing and the method exits on the next check.
            Envelope = RBd.TrackNew(Doc.ActiveView.ScreenDisplay, Nothing)
            isdrawing = False

            If Envelope Is Nothing Then Exit Sub

            FLy = EEdt.CurrentLayer

            FCl = FLy.FeatureClass

            BSmoothness = SettingsAccessor.Settings.BSmoothness
            BFreedom = SettingsAccessor.Settings.BFreedom
            BParEach = SettingsAccessor.Settings.BParEach

            ' With the BParEach setting on, each click asks for the parameters first, using the
            ' same checks and fallbacks as the S key, and saves them.
            If BParEach Then
                oInput = New ComboPromptForm
                Dim Smoot As String = oInput.getModalResult(ETMsg(15039), CStr(BSmoothness), CStr(BFreedom), _
                    ETMsg(14829), ETMsg(15056), 2, 20, 3, 10, Envelope)
                If IsNumeric(Split(Smoot, ETMsg(14865))(0)) Then
                    BSmoothness = Split(Smoot, ETMsg(14865))(0)
                Else
                    MsgBox(ETMsg(12404))
                    Exit Sub
                End If
                If BSmoothness < 2 Or BSmoothness > 20 Then BSmoothness = 5
                If IsNumeric(Split(Smoot, ETMsg(14865))(1)) Then
                    BFreedom = Split(Smoot, ETMsg(14865))(1)
                Else
                    MsgBox(ETMsg(12404))
                    Exit Sub
                End If
                If BFreedom < 3 Or BFreedom > 10 Then BFreedom = 5

                SettingsAccessor.Settings.BSmoothness = BSmoothness
                SettingsAccessor.Settings.BFreedom = BFreedom

                SettingsAccessor.Settings.Save()
            End If


            GDs = FCl
            SpR = GDs.SpatialReference

            ' The rectangle is tagged with the map's spatial reference and then projected into the
            ' feature class's reference, so the count and search below use the data's coordinates.
            Envelope.SpatialReference = MapSpR
            Envelope.Project(SpR)


            Spss = GeoHelper.CountFeatures(Envelope, FCl, SpR, ETMsg(266))
            ' If no features are counted, the method exits before any edit operation starts.
            If Spss <= 0 Then
                Exit Sub
            End If

            Area1 = Envelope
            ' The invalid area is bound to the editor's display and passed to the runner, and then
            ' every screen cache inside it is invalidated.
            Area = New InvalidArea
            Area.Display = Editor.Display

            If Shift = 1 Then
                IsForward = True
            Else
                IsForward = False
            End If


            FCr = GeoHelper.SearchFeatures(Envelope, FCl, SpR, ETMsg(266), ETMsg(287))

            ' All changes go into one edit operation named by ETMsg(15086), so a single undo
            ' reverses them. OpStarted lets the catch abort only an operation that is still open.
            Editor.StartOperation()
            OpStarted = True
            MCsr = New MouseCursor
            MCsr.SetCursor(2)
            Dim EErrors As Boolean = MapSession.GenFunRunner.ET_SmoothRun(FCl, FCr, ETMsg(15071), BSmoothness, BFreedom, Spss, Area, SpR, CType(MapSession.MxApplication, AppRef))
            ' Every cache in the area is redrawn.
            Area.Invalidate(esriScreenCache.esriAllScreenCaches)
            Editor.StopOperation(ETMsg(15086))
            OpStarted = False

            ' After the operation is stopped, the layer's table is refreshed to show the changed
            ' attributes.
            TableRefresher.ET_RefreshTable(FLy)

        Catch
            MsgBox(ETMsg(339) & Err.Number & ETMsg(352) & Err.Description & ETMsg(357) & Err.Source & _
            ETMsg(1275))
            If OpStarted Then Editor.AbortOperation()
        Finally
            ' The Finally block releases the document, map and cursor on every exit path,
            ' including the early Exit Sub returns.
            MapHelpers.ETReleaseObject(CObj(Doc))
            MapHelpers.ETReleaseObject(CObj(MAP))
            MapHelpers.ETReleaseObject(CObj(FCr))
            Editor = Nothing
            AAV = Nothing
            Envelope = Nothing
            RBd = Nothing
            EEdt = Nothing
            FLy = Nothing
            FCl = Nothing
            SpR = Nothing
            Area = Nothing
            MCsr = Nothing
            GDs = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Only the latest position is kept; OnKeyUp reads it when a key is released.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            mouse_x = X
            mouse_y = Y
        Catch ex As Exception
            MsgBox(ETMsg(339) & Err.Number & ETMsg(352) & Err.Description & ETMsg(357) & Err.Source & _
            ETMsg(4808))
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub


End Class
End Namespace
