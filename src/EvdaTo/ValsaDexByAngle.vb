' Runs an ArcMap edit tool: the user drags a rectangle, and features of the current edit layer
' inside it go to GenFunRunner.ET_Densify as one edit operation, using two tolerances kept in
' settings. OnCreate stores the application and subscribes to editor events, and the enabled flag
' is rechecked whenever editing starts or stops. OnClick caches the focus map's view and display
' transformation, which OnKeyUp needs. OnMouseMove records the pointer, so pressing S opens the
' tolerance dialog at that spot. OnMouseDown tracks the rectangle, may prompt for tolerances,
' projects the rectangle into the layer's spatial reference, counts and fetches features, and
' aborts the operation if anything fails.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Editor
Imports System.Runtime.InteropServices
Imports GenFunRuntime
Imports Support

Imports System.IO
Imports System
Imports System.Math
Imports System.Configuration.Install
Imports System.Windows.Forms


Namespace EvdaTo
<ComClass(ValsaDexByAngle.ClassId, ValsaDexByAngle.InterfaceId, ValsaDexByAngle.EventsId)> _
<ProgId("RenveTia10.ValsaDexByAngle")> _
Public NotInheritable Class ValsaDexByAngle
    Inherits BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' These three GUIDs fix the tool's COM identity, so changing any of them makes registration
    ''' treat it as a new component.
    ''' </summary>
    Public Const ClassId As String = "fed48064-d69e-4e91-8fe3-d54edb3e1c6a"
    Public Const InterfaceId As String = "de568321-653f-49e2-a496-9c86d32d650c"
    Public Const EventsId As String = "91358f17-f4c6-4225-b221-5d33259ffd08"
#End Region

    ''' <summary>
    ''' Shared by all instances, so additions are made under SyncLock in the constructor; a
    ''' WeakReference does not keep a tool alive.
    ''' </summary>
    Private Shared s_instances As New List(Of WeakReference)

#Region "Component Category Registration"
    ''' <summary>
    ''' Fills the BaseTool captions and help from the resource table; if the cursor resource fails
    ''' to load, the error is swallowed and m_cursor stays unset, so construction still succeeds.
    ''' </summary>
    Public Sub New()
        SyncLock s_instances
            s_instances.Add(New WeakReference(Me))
        End SyncLock
        MyBase.m_category = ResourceStrings.GetString(71)
        MyBase.m_caption = ResourceStrings.GetString(16042)
        MyBase.m_message = ResourceStrings.GetString(35403)
        MyBase.m_toolTip = ResourceStrings.GetString(35585)
        MyBase.m_name = ResourceStrings.GetString(35871)
        MyBase.m_helpID = 1010
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.densify_angle7
        Try
            Dim _Stream As New MemoryStream(ImageResources.Select_Rect_ET)
            m_cursor = New System.Windows.Forms.Cursor(_Stream)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Called during COM registration; registration and unregistration build the same category key,
    ''' so the two paths must stay in step.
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

    ''' <summary>
    ''' The key is resource string 1 formatted with the type's GUID, then passed to MxCommands.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim s As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(s)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim s As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(s)
    End Sub

#End Region

    Private m_Editor As IEditor
    ''' <summary>
    ''' Declared WithEvents so OnStartEditing and OnStopEditing reach the handlers below once
    ''' OnCreate assigns the editor.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' Assigned in OnClick, which also subscribes AfterDraw; until then no draw events arrive.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map

    ''' <summary>
    ''' Cached value returned by Enabled, so it changes only in OnCreate and the two editor event
    ''' handlers.
    ''' </summary>
    Private m_bEnabled As Boolean
    Private m_refreshState As String
    ''' <summary>
    ''' These three are set only in OnClick; pressing a key before any click leaves pDispTrans as
    ''' Nothing, and OnKeyUp then fails inside its Try and shows a message.
    ''' </summary>
    Private pActiveView As IActiveView
    Private pDispTrans As IDisplayTransformation
    Private pDisplay As IScreenDisplay


    ''' <summary>
    ''' Last pointer position in screen pixels, written by OnMouseMove and read by OnKeyUp.
    ''' </summary>
    Private vpX As Integer
    Private vpY As Integer
    ''' <summary>
    ''' True while the rubber band is being tracked in OnMouseDown.
    ''' </summary>
    Private lInAbort As Boolean

    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            If Not hook Is Nothing Then
                ' Only an ArcMap application hook enables the tool; any other hook disables it.
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = hook
                    m_Editor = EditorAccess.GetEditor()
                    m_pEditorEvents = m_Editor
                    ' If editing has not started yet, m_bEnabled keeps its default False until
                    ' OnStartEditing rechecks it.
                    If m_Editor.EditState = esriEditState.esriStateEditing Then
                        m_bEnabled = GeoHelper.CheckEditLayer(ResourceStrings.GetString(3078))
                        MyBase.m_enabled = m_bEnabled
                    End If
                Else
                    MyBase.m_enabled = False
                End If
            End If
        Catch ex As Exception
            ' Err.Description reads the VB Err object that the Catch has filled from ex.
            Dim st As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly, m_category)
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bEnabled
        End Get
    End Property

    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Try
            ' A failed check disables the tool rather than leaving it in its earlier state.
            m_bEnabled = GeoHelper.CheckEditLayer(ResourceStrings.GetString(3078))
        Catch ex As Exception
            m_bEnabled = False
            Dim st As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546), MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub

    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        Try
            ' Unlike OnStartEditing, a failure here leaves m_bEnabled at its previous value.
            m_bEnabled = GeoHelper.CheckEditLayer(ResourceStrings.GetString(3078))
        Catch ex As Exception
            Dim st As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629), MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub

    Private Sub m_pActiveViewEvents_AfterDraw(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            ' Refresh triggers another draw and another AfterDraw. Switching m_refreshState to a
            ' different value right after the refresh makes it happen once instead of on every
            ' draw.
            If m_refreshState = ResourceStrings.GetString(94) Then
                pActiveView.Refresh()
                m_refreshState = ResourceStrings.GetString(101)
            End If
        Catch ex As Exception
            Dim st As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698), MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub

    Public Overrides Sub OnClick()

        Dim pApp As IApplication = MapSession.MxApplication
        Dim pMxDoc As IMxDocument = pApp.Document
        ' Each click replaces the cached view and the AfterDraw subscription with the current
        ' focus map.
        pActiveView = pMxDoc.FocusMap
        pDispTrans = pActiveView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = pMxDoc.FocusMap
        pDisplay = pActiveView.ScreenDisplay

    End Sub
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Try
            ' A point's envelope has zero size, and Expand by ratio 1.1 keeps it zero-sized; it
            ' only passes the pointer location to the dialog as CtEnv.
            Dim CtPt As IPoint = pDispTrans.ToMapPoint(vpX, vpY)
            Dim CtEnv As IEnvelope = CtPt.Envelope
            CtEnv.Expand(1.1, 1.1, True)

            ' Only the S key changes settings, though the map point above is computed for every
            ' key released.
            If keyCode = Keys.S Then
                Dim mrb As New DualInputDialog
                Dim myA1 As Double = SettingsAccessor.Settings.DenATol1
                Dim myA2 As Double = SettingsAccessor.Settings.DenATol2
                Dim dialin As String = mrb.getModalResult(ResourceStrings.GetString(35302), myA1, myA2, ResourceStrings.GetString(12359), ResourceStrings.GetString(35335), ResourceStrings.GetString(6825), ResourceStrings.GetString(6825), False, False, CtEnv)

                ' The dialog returns both values in one string split on resource separator 12401;
                ' field 0 is the first tolerance and field 1 the second. A reply with no separator
                ' makes index 1 throw, and the outer Catch reports it.
                If IsNumeric(Split(dialin, ResourceStrings.GetString(12401))(0)) Then
                    myA1 = CDbl(Split(dialin, ResourceStrings.GetString(12401))(0))
                Else
                    Dim rt As MsgBoxResult = MsgBox(ResourceStrings.GetString(12404), MsgBoxStyle.OkOnly, Nothing)
                    Exit Sub
                End If
                If IsNumeric(Split(dialin, ResourceStrings.GetString(12401))(1)) Then
                    myA2 = CDbl(Split(dialin, ResourceStrings.GetString(12401))(1))
                Else
                    Dim rt As MsgBoxResult = MsgBox(ResourceStrings.GetString(12404), MsgBoxStyle.OkOnly, Nothing)
                    Exit Sub
                End If

                ' The first tolerance must be above zero and the second may be zero: 2.5 and 0
                ' pass, 0 and 1 are rejected, and settings stay unchanged.
                If myA1 <= 0 Or myA2 < 0 Then
                    Dim st As MsgBoxResult = MsgBox(ResourceStrings.GetString(12453), MsgBoxStyle.OkOnly, Nothing)
                    Exit Sub
                End If

                ' Saved at once, so the next drag in OnMouseDown reads the new values.
                SettingsAccessor.Settings.DenATol1 = myA1
                SettingsAccessor.Settings.DenATol2 = myA2
                SettingsAccessor.Settings.Save()
            End If

        Catch ex As Exception
            Dim st As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.GetString(106), MsgBoxStyle.OkOnly, Nothing)
        End Try

    End Sub
    ''' <summary>
    ''' Empty override; all key handling happens in OnKeyUp.
    ''' </summary>
    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    ''' <summary>
    ''' Needs editing active with a current feature layer; every exit, early or by error, goes
    ''' through Finally, which releases the COM objects.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim lIFC As Integer
        Dim activeView As IActiveView

        Dim pFeatureCls As IFeatureClass
        Dim pFeatureLayer As IFeatureLayer

        Dim pEditLayers As IEditLayers
        Dim pEnvelope As IEnvelope
        Dim pEnvArea As IArea
        Dim pGeoDataset As IGeoDataset
        Dim pSpatialReference As ISpatialReference
        Dim pMapSpatialReference As ISpatialReference
        Dim pFeatCursor As IFeatureCursor
        Dim pMap As IMap
        Dim pMxDoc As IMxDocument = Nothing
        Dim pMouseCursor As IMouseCursor
        Dim pCurrentEditor As IEditor = Nothing
        Dim pInvalidAreaTemp As ESRI.ArcGIS.Geodatabase.IInvalidArea
        Dim pRubberEnv As IRubberBand
        Dim lIsSub As Boolean
        Dim lCanStack As Boolean
        Dim lOpStarted As Boolean = False
        Dim Ldgn As Boolean
        Dim dblXY As Double
        Dim dblZ As Double
        Dim pApp As IApplication
        Dim pAppRef As AppRef

        pMap = Nothing
        pFeatCursor = Nothing


        Try

            ' Created lazily once and kept on MapSession for later drags.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New TGTEGenFunRunClass
            End If

            pCurrentEditor = EditorAccess.GetEditor()
            lInAbort = True

            Ldgn = MapHelpers.LicSim(pCurrentEditor)

            pApp = MapSession.MxApplication
            pMxDoc = pApp.Document
            pMap = pMxDoc.FocusMap

            pMapSpatialReference = pMap.SpatialReference

            activeView = pMap

            pEditLayers = pCurrentEditor

            pRubberEnv = New RubberEnvelopeClass
            ' Returns Nothing when no rectangle results, and the tool then exits before any edit
            ' starts.
            pEnvelope = pRubberEnv.TrackNew(pMxDoc.ActiveView.ScreenDisplay, Nothing)
            lInAbort = False

            If pEnvelope Is Nothing Then
                Exit Sub
            End If
            ' The editor's current layer is the only layer edited; its feature class supplies the
            ' data and its spatial reference.
            pFeatureLayer = pEditLayers.CurrentLayer
            pFeatureCls = pFeatureLayer.FeatureClass

            dblXY = SettingsAccessor.Settings.DenATol1
            dblZ = SettingsAccessor.Settings.DenATol2

            ' DenAParEach decides whether to prompt on every drag. When it is off, the stored
            ' tolerances are used as they are. This overwrites the value taken from LicSim.
            Ldgn = SettingsAccessor.Settings.DenAParEach
            If Ldgn = True Then
                Dim mrb As New DualInputDialog
                ' Same parsing and range rules as OnKeyUp, but the dragged envelope is passed; any
                ' rejected input exits before the operation starts, so nothing is edited.
                Dim dialin As String = mrb.getModalResult(ResourceStrings.GetString(35302), dblXY, dblZ, ResourceStrings.GetString(12359), ResourceStrings.GetString(35335), ResourceStrings.GetString(6825), ResourceStrings.GetString(6825), False, False, pEnvelope)

                If IsNumeric(Split(dialin, ResourceStrings.GetString(12401))(0)) Then
                    dblXY = CDbl(Split(dialin, ResourceStrings.GetString(12401))(0))
                Else
                    MsgBox(ResourceStrings.GetString(12404))
                    Exit Sub
                End If
                If IsNumeric(Split(dialin, ResourceStrings.GetString(12401))(1)) Then
                    dblZ = CDbl(Split(dialin, ResourceStrings.GetString(12401))(1))
                Else
                    MsgBox(ResourceStrings.GetString(12404))
                    Exit Sub
                End If

                If dblXY <= 0 Or dblZ < 0 Then
                    Dim st As MsgBoxResult = MsgBox(ResourceStrings.GetString(12453), MsgBoxStyle.OkOnly, Nothing)
                    Exit Sub
                End If

                SettingsAccessor.Settings.DenATol1 = dblXY
                SettingsAccessor.Settings.DenATol2 = dblZ
                SettingsAccessor.Settings.Save()

            End If

            pGeoDataset = pFeatureCls

            pSpatialReference = pGeoDataset.SpatialReference
            ' The tracked envelope is in map coordinates; it is tagged with the map's reference
            ' and then projected into the feature class's, so the spatial query below matches the
            ' stored data.
            pEnvelope.SpatialReference = pMapSpatialReference
            pEnvelope.Project(pSpatialReference)

            lIFC = GeoHelper.CountFeaturesInEnvelope(pEnvelope, pFeatureCls, pSpatialReference, ResourceStrings.GetString(266))
            ' Exiting on zero features comes before StartOperation, so no empty operation is
            ' recorded.
            If lIFC <= 0 Then Exit Sub

            pEnvArea = pEnvelope

            pInvalidAreaTemp = New InvalidAreaClass
            pInvalidAreaTemp.Display = pCurrentEditor.Display

            If Shift = 1 Then
                lIsSub = True
            Else
                lIsSub = False
            End If

            pFeatCursor = GeoHelper.GetFeatureCursor(pEnvelope, pFeatureCls, pSpatialReference, ResourceStrings.GetString(266), ResourceStrings.GetString(287))

            ' lOpStarted marks the operation as open, so the Catch aborts it only after it has
            ' really started.
            pCurrentEditor.StartOperation()
            lOpStarted = True

            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)

            pAppRef = MapSession.MxApplication
            ' ET_Densify receives the cursor, both tolerances, both spatial references, the
            ' feature count and the invalid area, and its result goes into lCanStack.
            lCanStack = MapSession.GenFunRunner.ET_Densify(pFeatCursor, ResourceStrings.GetString(21116), dblXY, dblZ, pSpatialReference, pMapSpatialReference, lIFC, pInvalidAreaTemp, pAppRef)
            ' Redraws whatever area pInvalidAreaTemp collected, across all screen caches.
            pInvalidAreaTemp.Invalidate(esriScreenCache.esriAllScreenCaches)

            ' Closing the operation here makes the whole densify one undo step; lOpStarted is
            ' cleared so a later error does not abort a finished operation.
            pCurrentEditor.StopOperation(ResourceStrings.GetString(35364))
            lOpStarted = False

            ' Refreshes the layer's attribute table after the edits are committed.
            TableRefresher.ET_RefreshTable(pFeatureLayer)

        Catch ex As Exception
            If lOpStarted Then
                lOpStarted = False
                ' Aborting rolls back every change made since StartOperation.
                pCurrentEditor.AbortOperation()
            End If
            Dim st As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(1275), MsgBoxStyle.OkOnly, Nothing)
        Finally
            ' Runs on all exits, including the early Exit Sub paths inside the Try.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pFeatCursor)

            pCurrentEditor = Nothing
            activeView = Nothing
            pEnvelope = Nothing
            pRubberEnv = Nothing
            pEditLayers = Nothing
            pFeatureLayer = Nothing
            pFeatureCls = Nothing
            pSpatialReference = Nothing
            pInvalidAreaTemp = Nothing
            pMouseCursor = Nothing
            pGeoDataset = Nothing

        End Try

    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        ' get location of the mouse when it moves
        Try
            ' Stored only for OnKeyUp, which turns it into a map point.
            vpX = X
            vpY = Y
        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4808), MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Empty override; the rectangle is finished inside OnMouseDown by TrackNew.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

End Class
End Namespace
