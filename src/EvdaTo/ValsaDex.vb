' An ArcMap tool that, during an edit session, lets the user drag a rectangle over the map and
' hands the features of the current edit layer inside it to MapSession.GenFunRunner.ET_Densify
' with two tolerances, wrapped in a single undoable edit operation. The tool's enabled state comes
' from a license check that is run at creation and again on editor start and stop events. Both
' tolerances persist in SettingsAccessor.Settings and can be changed with the S key or, when
' DenParEach is set, on every drag. OnClick must run before OnKeyUp or AfterDraw, because it
' caches the active view, display transformation and map event source they use, while OnMouseMove
' supplies the cursor position OnKeyUp reads.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Editor
Imports System.Runtime.InteropServices
Imports System.IO
Imports Support

Namespace EvdaTo
''' <summary>
''' The three GUIDs in the attribute must match the constants below, since they form the COM
''' identity used by registration.
''' </summary>
<Microsoft.VisualBasic.ComClass("5b89afee-7ae0-4ed6-b269-f34ed40acdfd", "669005ac-5e75-44a4-9efd-bbb39ed1e2f7", "12968992-849c-4a81-b4f0-df34ee22754a"), ProgId("RenveTia10.ValsaDex")> _
Public NotInheritable Class ValsaDex
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "5b89afee-7ae0-4ed6-b269-f34ed40acdfd"
    Public Const InterfaceId As String = "669005ac-5e75-44a4-9efd-bbb39ed1e2f7"
    Public Const EventsId As String = "12968992-849c-4a81-b4f0-df34ee22754a"
#End Region

    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.
    Dim editors As IEditor
    ''' <summary>
    ''' Bound in OnCreate so the editor's start and stop editing events reach the handlers below.
    ''' </summary>
    Dim WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    ''' <summary>
    ''' Bound in OnClick to the focus map, so AfterDraw fires for that map until the next click
    ''' rebinds it.
    ''' </summary>
    Dim WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map
    ''' <summary>
    ''' Backing value for the Enabled override; it stays False until a license check succeeds.
    ''' </summary>
    Dim Enable As Boolean
    ''' <summary>
    ''' Only compared and reassigned in AfterDraw.
    ''' </summary>
    Dim m_refreshState As String

    ''' <summary>
    ''' Weak references record each constructed instance without keeping it alive; the list is
    ''' shared, so additions are made under its lock.
    ''' </summary>
    Private Shared s_instances As List(Of WeakReference) = New List(Of WeakReference)
    Public Sub New()
        SyncLock s_instances
            s_instances.Add(New WeakReference(Me))

            ' Base tool captions come from the shared resource table, indexed by number.
            MyBase.m_category = ResourceStrings.desc(71)  'localizable text 
            MyBase.m_caption = ResourceStrings.desc(12344) 'localizable text 
            MyBase.m_message = ResourceStrings.desc(34811) 'localizable text 
            MyBase.m_toolTip = ResourceStrings.desc(34995) 'localizable text 
            MyBase.m_name = ResourceStrings.desc(35283)  'unique id, non-localizable (e.g. "MyCategory_MyTool")

            MyBase.m_helpID = 1010
            MyBase.m_helpFile = MapSession.HelpFilePath
            MyBase.m_bitmap = ImageResources.densify7

        End SyncLock
        ' The custom cursor is built from embedded image bytes; if loading fails the exception is
        ' swallowed and the tool keeps the default cursor.
        Try
            Dim ms As New IO.MemoryStream(ImageResources.Select_Rect_ET)
            m_cursor = New System.Windows.Forms.Cursor(ms)
        Catch ex As Exception
        End Try
    End Sub




#Region "Registration"

    ''' <summary>
    ''' Runs during COM registration so ArcMap can find the tool in its commands category.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The registry key is a resource format string filled with the class GUID; unregistration
        ' formats the same key so both act on one entry.
        Dim s As String = String.Format(ResourceStrings.desc(1), registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(s)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim s As String = String.Format(ResourceStrings.desc(1), registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(s)

    End Sub

#End Region
#End Region
    ''' <summary>
    ''' Hook setup runs once when ArcMap creates the tool; any failure is reported in a message box
    ''' instead of propagating.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then

                If TypeOf hook Is IMxApplication Then

                    MapSession.MxApplication = CType(hook, IMxApplication)

                    ' The editor is cached both for state queries and as the event source for the
                    ' start and stop editing handlers.
                    editors = EditorAccess.getEditor
                    Me.m_pEditorEvents = editors

                    ' When no edit session is active at creation, Enable keeps its False default
                    ' until OnStartEditing runs the license check.
                    If (editors.EditState = esriEditState.esriStateEditing) Then
                        Enable = GeoHelper.isLicensed(ResourceStrings.desc(3078))

                    End If
                    MyBase.m_enabled = Enable
                Else
                    ' A hook that isn't an ArcMap application disables the tool.
                    MyBase.m_enabled = False
                End If
            End If

        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.desc(71))
        End Try

    End Sub
    ''' <summary>
    ''' ArcMap polls this property, so it reports the Enable field kept current by the editor
    ''' handlers rather than the base flag.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean

        Get
            Enabled = Enable
        End Get

    End Property

    ''' <summary>
    ''' Starting an edit session enables the tool only if the license check passes; an exception
    ''' forces it off.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing

        Try
            Enable = GeoHelper.isLicensed(ResourceStrings.desc(3078))

        Catch ex As Exception
            Enable = False
            MsgBox(ResourceStrings.desc(339) & Err.Number & ResourceStrings.desc(352) & Err.Description & _
                   ResourceStrings.desc(357) & Err.Source & ResourceStrings.desc(4546), MsgBoxStyle.OkOnly)
        End Try

    End Sub
    ''' <summary>
    ''' This handler assigns the same license result as OnStartEditing, so stopping an edit session
    ''' doesn't by itself clear Enable.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing

        Try
            Enable = GeoHelper.isLicensed(ResourceStrings.desc(3078))

        Catch ex As Exception
            MsgBox(ResourceStrings.desc(339) & Err.Number & ResourceStrings.desc(352) & Err.Description & _
                   ResourceStrings.desc(357) & Err.Source & ResourceStrings.desc(4629), MsgBoxStyle.OkOnly)

        End Try

    End Sub

    Private Sub m_pActiveViewEvents_AfterDraw(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try

            ' When the state matches the first resource string the view is refreshed once more and
            ' the state switched to another value, so a match triggers a single extra refresh.
            If m_refreshState = ResourceStrings.desc(94) Then
                myActiveView.Refresh()
                m_refreshState = ResourceStrings.desc(101)
            End If

        Catch ex As Exception
            MsgBox(ResourceStrings.desc(339) & Err.Number & ResourceStrings.desc(352) & Err.Description & _
                   ResourceStrings.desc(357) & Err.Source & ResourceStrings.desc(4698), MsgBoxStyle.OkOnly)

        End Try

    End Sub

    ''' <summary>
    ''' Cached by OnClick for use by OnKeyUp and AfterDraw.
    ''' </summary>
    Dim myActiveView As IActiveView
    Dim myScreenDisplay As ESRI.ArcGIS.Display.IScreenDisplay
    Dim myDispTrans As IDisplayTransformation


    Public Overrides Sub OnClick()

        Dim app As IApplication = MapSession.MxApplication
        Dim myDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
        myDoc = app.Document

        ' The focus map is used both as active view and as draw-event source, so keys and redraws
        ' follow the map that was focused at click time.
        myActiveView = myDoc.FocusMap
        myDispTrans = myActiveView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = myDoc.FocusMap
        myScreenDisplay = myActiveView.ScreenDisplay

    End Sub
    ''' <summary>
    ''' Only the S key has an effect: it opens the tolerance dialog at the last mouse position,
    ''' validates both values and saves them as new defaults.
    ''' </summary>
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

        Try
            Dim Geom As IEnvelope
            ' Converts the pixel position stored by OnMouseMove into map units using the
            ' transformation cached in OnClick.
            Dim pt As IPoint = myDispTrans.ToMapPoint(myX, myY)
            Geom = pt.Envelope
            ' Expanding by ratio about the centre keeps the envelope centred on the cursor point
            ' passed to the dialog.
            Geom.Expand(1.1, 1.1, True)

            Dim Tol1 As Double
            Dim Tol2 As Double
            If keyCode = Keys.S Then
                Dim dr As New DualInputDialog
                Tol1 = SettingsAccessor.Settings.DenTol1
                Tol2 = SettingsAccessor.Settings.DenTol2
                Dim results As String = dr.getModalResult(ResourceStrings.desc(12344), CStr(Tol1), CStr(Tol2), ResourceStrings.desc(12359), ResourceStrings.desc(12382), ResourceStrings.desc(6825), ResourceStrings.desc(6825), False, False, Geom)

                ' The dialog returns both values in one string split on a resource separator; a
                ' non-numeric token shows a message and leaves settings untouched, and a reply
                ' with no second token makes the index throw into the catch below.
                If IsNumeric(Split(results, ResourceStrings.desc(12401))(0)) Then Tol1 = CDbl(Split(results, ResourceStrings.desc(12401))(0)) Else Dim rv As MsgBoxResult = MsgBox(ResourceStrings.desc(12404)) : Exit Sub
                If IsNumeric(Split(results, ResourceStrings.desc(12401))(1)) Then Tol2 = CDbl(Split(results, ResourceStrings.desc(12401))(1)) Else Dim rv As MsgBoxResult = MsgBox(ResourceStrings.desc(12404)) : Exit Sub
                ' Tol1 must be positive and Tol2 non-negative: replies 5 and 0 are saved, while 0
                ' and 1 are rejected because Tol1 is not above zero.
                If Tol1 <= 0 Or Tol2 < 0 Then Dim rv As MsgBoxResult = MsgBox(ResourceStrings.desc(12453)) : Exit Sub
                SettingsAccessor.Settings.DenTol1 = Tol1
                SettingsAccessor.Settings.DenTol2 = Tol2
                SettingsAccessor.Settings.Save()

            End If

        Catch ex As Exception

            ' Any failure, including a malformed dialog reply, ends in a single message box.
            Dim rv As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.desc(106))
        End Try


    End Sub
    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)


    End Sub
    ''' <summary>
    ''' Last pointer position, written by OnMouseMove and read by OnKeyUp.
    ''' </summary>
    Dim myX As Integer
    Dim myY As Integer
    ''' <summary>
    ''' Set only around rubber-band tracking in OnMouseDown.
    ''' </summary>
    Dim bLockFoc As Boolean
    ''' <summary>
    ''' A drag selects features by rectangle and runs the external routine over them in one edit
    ''' operation; the Finally block releases COM objects on every exit path, early exits included.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim m_pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = Nothing
        Dim m_pMap As ESRI.ArcGIS.Carto.IMap = Nothing
        Dim env_dis As ESRI.ArcGIS.Geometry.IEnvelope
        Dim feat_cursor As IFeatureCursor = Nothing
        Dim Invalidation As ESRI.ArcGIS.Geodatabase.IInvalidArea
        Dim result As Boolean
        Dim eds As IEditor
        Dim bOpStarted As Boolean = False
        Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView
        Dim editLayers As ESRI.ArcGIS.Editor.IEditLayers
        Dim rubberEn As IRubberBand
        Dim pFLyr As IFeatureLayer
        Dim pfc As IFeatureClass
        Dim gdataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim fSr As ISpatialReference
        Dim cp As ESRI.ArcGIS.Framework.IMouseCursor
        Dim selfeats As Boolean
        Dim doDens As Boolean
        Try
            ' The runner is created lazily and shared through MapSession, so later drags reuse one
            ' instance.
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRun
            eds = EditorAccess.getEditor
            bLockFoc = True
            selfeats = MapHelpers.isSelFeats(eds)

            'Get the map document interface
            Dim app As IApplication = MapSession.MxApplication
            m_pMxDoc = app.Document
            'Get the focus map from the document
            m_pMap = m_pMxDoc.FocusMap
            Dim sr As ESRI.ArcGIS.Geometry.ISpatialReference = m_pMap.SpatialReference
            pActiveView = m_pMap
            editLayers = eds

            rubberEn = New RubberEnvelope
            ' TrackNew blocks until the user finishes the drag; a Nothing result means no
            ' rectangle, and the method returns before any setting or edit is touched.
            env_dis = rubberEn.TrackNew(pActiveView.ScreenDisplay, Nothing)
            bLockFoc = False

            If env_dis Is Nothing Then Exit Sub

            pFLyr = editLayers.CurrentLayer
            pfc = pFLyr.FeatureClass
            Dim Tol1 As Double
            Dim Tol2 As Double
            Tol1 = SettingsAccessor.Settings.DenTol1
            Tol2 = SettingsAccessor.Settings.DenTol2
            ' When DenParEach is set, the stored tolerances are offered as defaults on every drag,
            ' and accepted values replace them in the settings.
            Dim ganswer As Boolean = SettingsAccessor.Settings.DenParEach
            If ganswer = True Then
                Dim dr As New DualInputDialog
                Dim results As String = dr.getModalResult(ResourceStrings.desc(12344), CStr(Tol1), CStr(Tol2), ResourceStrings.desc(12359), ResourceStrings.desc(12382), ResourceStrings.desc(6825), ResourceStrings.desc(6825), False, False, env_dis)

                If IsNumeric(Split(results, ResourceStrings.desc(12401))(0)) Then Tol1 = CDbl(Split(results, ResourceStrings.desc(12401))(0)) Else Dim rv As MsgBoxResult = MsgBox(ResourceStrings.desc(12404)) : Exit Sub
                If IsNumeric(Split(results, ResourceStrings.desc(12401))(1)) Then Tol2 = CDbl(Split(results, ResourceStrings.desc(12401))(1)) Else Dim rv As MsgBoxResult = MsgBox(ResourceStrings.desc(12404)) : Exit Sub
                If Tol1 <= 0 Or Tol2 < 0 Then Dim rv As MsgBoxResult = MsgBox(ResourceStrings.desc(12453)) : Exit Sub
                SettingsAccessor.Settings.DenTol1 = Tol1
                SettingsAccessor.Settings.DenTol2 = Tol2
                SettingsAccessor.Settings.Save()
            End If

            gdataset = pfc
            fSr = gdataset.SpatialReference
            ' The tracked envelope is in map coordinates, so it is tagged with the map's reference
            ' and projected into the feature class's reference before querying that class.
            env_dis.SpatialReference = sr
            env_dis.Project(fSr)

            ' Counting first means an empty rectangle exits before an edit operation is started,
            ' so no empty undo step is recorded.
            Dim n As Integer = GeoHelper.CountFeatures(env_dis, pfc, fSr, ResourceStrings.desc(266))

            If n <= 0 Then
                Exit Sub
            End If

            Dim myarea As ESRI.ArcGIS.Geometry.IArea = env_dis
            ' The invalid area gathers the screen regions the routine touches, and is then redrawn
            ' across all caches once the routine returns.
            Invalidation = New InvalidArea
            Invalidation.Display = eds.Display
            If Shift = 1 Then
                doDens = True
            Else
                doDens = False
            End If

            feat_cursor = GeoHelper.GetFeatureCursor(env_dis, pfc, fSr, ResourceStrings.desc(266), ResourceStrings.desc(287))

            ' bOpStarted is true only between StartOperation and StopOperation, so the catch
            ' aborts exactly an open operation and rolls back partial edits.
            eds.StartOperation()
            bOpStarted = True
            cp = New ESRI.ArcGIS.Framework.MouseCursor
            cp.SetCursor(2)
            ' The count n is passed along with both spatial references, letting the routine work
            ' in feature coordinates while still knowing the map's reference.
            result = MapSession.GenFunRunner.ET_Densify(feat_cursor, ResourceStrings.desc(12540), Tol1, Tol2, fSr, sr, n, Invalidation, MapSession.MxApplication)
            Invalidation.Invalidate(esriScreenCache.esriAllScreenCaches)
            eds.StopOperation(ResourceStrings.desc(12553))
            bOpStarted = False
            ' Refreshes the layer's table so attribute views reflect the edited features.
            TableRefresher.ET_RefreshTable(pFLyr)

            Exit Sub
        Catch ex As Exception
            If bOpStarted Then eds.AbortOperation()
            Dim rv As MsgBoxResult = MsgBox(ResourceStrings.desc(339) & Err.Number & ResourceStrings.desc(352) & Err.Description & _
                   ResourceStrings.desc(357) & Err.Source & ResourceStrings.desc(1275), MsgBoxStyle.OkOnly)
            Exit Sub
        Finally
            ' COM objects get an explicit release here, while the other locals are only set to
            ' Nothing.
            MapHelpers.ETReleaseObject(m_pMxDoc)
            MapHelpers.ETReleaseObject(m_pMap)
            MapHelpers.ETReleaseObject(feat_cursor)
            eds = Nothing
            pActiveView = Nothing
            env_dis = Nothing
            rubberEn = Nothing
            editLayers = Nothing
            pFLyr = Nothing
            pfc = Nothing
            fSr = Nothing
            Invalidation = Nothing
            cp = Nothing
            gdataset = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Stores the pointer position every move so the S key dialog can be placed at the cursor.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Try
            myX = X
            myY = Y
        Catch ex As Exception
            MsgBox(ResourceStrings.desc(339) & Err.Number & ResourceStrings.desc(352) & Err.Description & ResourceStrings.desc(357) & Err.Source & ResourceStrings.desc(4808), MsgBoxStyle.OkOnly)
        End Try

    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)


    End Sub

End Class
End Namespace
