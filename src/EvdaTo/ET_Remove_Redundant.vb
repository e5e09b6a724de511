Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports Support

Namespace EvdaTo
''' <summary>
''' This is a tool that, on mouse down, tracks a rectangle over the map and removes redundant nodes
''' from features of the current edit layer inside it, all as one undoable edit operation. The Guid
''' must equal ClassId.
''' </summary>
<ComClass(ETRemoveRedundant.ClassId, ETRemoveRedundant.InterfaceId, ETRemoveRedundant.EventsId), _
ProgId("RenveTia10.ETRemoveRedundant") _
 > Public NotInheritable Class ETRemoveRedundant
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "87a8b83b-09d9-418a-8782-7deb24fdc7d7"
    Public Const InterfaceId As String = "a6e72aab-c7a4-4dea-8a84-a8b9d56948e1"
    Public Const EventsId As String = "8b774085-2e24-416f-954b-f98b4941bd49"
#End Region

#Region "Class Instance Counting"
    ''' <summary>
    ''' Weak references record each instance without keeping it alive. The list is shared by all
    ''' instances, which is why the constructor adds to it under SyncLock.
    ''' </summary>
    Private Shared m_cInstances As New System.Collections.Generic.List(Of WeakReference)
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Registration and unregistration format the same resource template with the class GUID,
        ' so both address the same category entry.
        Dim strCAT As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(strCAT)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim strCAT As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(strCAT)
    End Sub
#End Region

#Region "private variables"
    Private pCurrentEditor As IEditor
    ' Declare new editor object with events
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    ' Declare new ActiveView object with events
    Private WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map
    Private m_bEnabled As Boolean
    Private m_refreshState As String
    Private m_pActiveView As ESRI.ArcGIS.Carto.IActiveView
    Private m_pDisplayTrans As IDisplayTransformation
    Private m_pScreenDisplay As IScreenDisplay
    Private m_X As Integer
    Private m_Y As Integer
    Private pointerClicked As Boolean
#End Region

#Region "Class Constructor"
    Public Sub New()
        MyBase.New()

        SyncLock ETRemoveRedundant.m_cInstances
            ' Add a new weak reference to this instance.  Note that
            ' m_cInstances is a shared member.
            ETRemoveRedundant.m_cInstances.Add(New WeakReference(Me))

        End SyncLock

        ''' Labels
        m_category = ResourceStrings.GetString(71)  '  localizable text
        m_caption = ResourceStrings.GetString(33092)  '  localizable text
        m_message = ResourceStrings.GetString(48427)  '  localizable text
        m_toolTip = ResourceStrings.GetString(48591)  '  localizable text
        m_name = ResourceStrings.GetString(48907)   '  unique ID for the currrent Extension housing this command
        ''' Bmp
        m_bitmap = ImageResources.remove_redundant_nodes1
        ''' Cursor
        Try
            ' The cursor is built from an embedded image. Any failure is swallowed, so the tool is
            ' still constructed with m_cursor left unset.
            Dim ms As New System.IO.MemoryStream(ImageResources.Select_Rect_ET)
            m_cursor = New Cursor(ms)
        Catch ex As Exception

        End Try
        ''' HelpID
        m_helpID = 1006
        ''' Help
        m_helpFile = MapSession.HelpFilePath
    End Sub
#End Region

#Region "ArcGIS component category registrar generated code"


    '''<summary>
    ''' Enable the Command according to the Edit State
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object) ''' Obligatory Member
        Try

            If hook IsNot Nothing Then
                ' Validate that we are in ArcMap 
                If TypeOf hook Is IMxApplication Then
                    ''Holds a reference to the application object
                    MapSession.MxApplication = CType(hook, ESRI.ArcGIS.ArcMapUI.IMxApplication)

                    ''Call up the ArcGIS Editor and set it equal to the current IEditor2 object
                    pCurrentEditor = EditorAccess.ETGetEditor()

                    'Set the CurrentEditor Object equal to the EditorExtension created above
                    m_pEditorEvents = pCurrentEditor

                    ' This copies whatever m_bEnabled holds at this moment. Enabled below returns
                    ' m_bEnabled directly, so m_enabled does not decide the button state.
                    m_enabled = m_bEnabled 'Share the ArcMap Editor Extension if it's Enabled
                Else
                    m_enabled = False
                End If
            End If
        Catch ex As Exception
            Dim dummy As MsgBoxResult
            dummy = MsgBox(Err.Description, , ResourceStrings.GetString(71))
            Exit Sub
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' This overrides the base property to return m_bEnabled. The tool therefore follows the result
    ''' of the last edit-state check, and stays False after a failed start check.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bEnabled
        End Get
    End Property

    Private Sub CheckEdit_State_Started() Handles m_pEditorEvents.OnStartEditing
        ' -- Called for the OnEditorStartedEditingClass event
        Try
            ''Enable or Disable the Control according to the current Edit State
            m_bEnabled = GeoHelper.ETGetEditState(ResourceStrings.GetString(3078))

        Catch ex As Exception
            m_bEnabled = False
            Dim dummy As MsgBoxResult
            dummy = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546), , Nothing)
        End Try
    End Sub

    Private Sub CheckEdit_State_Stopped() Handles m_pEditorEvents.OnStopEditing
        Try
            ''Enable or Disable the Control according to the current Edit State
            m_bEnabled = GeoHelper.ETGetEditState(ResourceStrings.GetString(3078))
        Catch ex As Exception

            Dim dummy As MsgBoxResult
            dummy = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629), , Nothing)
        End Try
    End Sub

    Private Sub m_pActiveViewEvents_AfterDraw(ByVal display As IDisplay, ByVal Phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Dim er As String()
        Dim dummy As MsgBoxResult
        Try

            ' The refresh runs only while m_refreshState holds the first resource value, and then
            ' m_refreshState is switched to the second. One request gives one refresh, not a refresh on
            ' every later draw phase.
            If (m_refreshState = ResourceStrings.GetString(94)) Then
                'How to Refresh Direct Screen 
                m_pActiveView.Refresh()
                m_refreshState = ResourceStrings.GetString(101)
            End If
        Catch ex As Exception
            ' New String(6) creates seven slots, 0 through 6, which String.Concat joins in order.
            er = New String(6) {}
            er(0) = ResourceStrings.GetString(339)
            er(1) = Err.Number
            er(2) = ResourceStrings.GetString(352)
            er(3) = Err.Description
            er(4) = ResourceStrings.GetString(357)
            er(5) = Err.Source
            er(6) = ResourceStrings.GetString(4698)
            dummy = MsgBox(String.Concat(er))
        End Try
    End Sub

    ''' <summary>
    ''' The active view, display transformation and screen display are cached here. The focus map is
    ''' also bound to m_pActiveViewEvents so its events reach this class. m_pActiveViewEvents_AfterDraw uses
    ''' m_pActiveView, so it depends on OnClick having run first.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pApp As IApplication = MapSession.MxApplication
        Dim m_document As IMxDocument
        m_document = pApp.Document
        m_pActiveView = m_document.FocusMap
        m_pDisplayTrans = (m_pActiveView.ScreenDisplay.DisplayTransformation)
        m_pActiveViewEvents = m_document.FocusMap
        m_pScreenDisplay = m_pActiveView.ScreenDisplay
    End Sub

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pMxDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pActiveView As IActiveView
        Dim pFLayer As IFeatureLayer
        Dim pFClass As IFeatureClass
        Dim pGeoDataSet As IGeoDataset
        Dim pExt As IEnvelope
        Dim pRubberEnv As IRubberBand
        Dim pArea As IArea
        Dim pInvalidArea As IInvalidArea = Nothing
        Dim pFeatCursQ As IFeatureCursor = Nothing
        Dim dblTolerance As Integer
        Dim pEditor As IEditor
        Dim pEditLayer As ESRI.ArcGIS.Editor.IEditLayers
        Dim pMoveCursor As IMouseCursor
        Dim pSpatRef As ISpatialReference
        Dim bResult As Boolean
        Dim pApp As IApplication
        Dim bOperationStarted As Boolean = False

        Try
            ' The runner is created on first use and kept in MapSession, so later clicks and the
            ' duplicate-line command reuse the same instance.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRun
            End If
            pEditor = EditorAccess.ETGetEditor()
            ' pointerClicked is True only while the rectangle is being tracked. It stays True if
            ' anything from here to TrackNew throws.
            pointerClicked = True

            Dim IsEngineEditing = MapHelpers.ETCheck_Edit_State(pEditor)
            pApp = MapSession.MxApplication
            pMxDoc = pApp.Document
            pMap = pMxDoc.FocusMap
            pActiveView = pMap
            pEditLayer = pEditor
            pRubberEnv = New RubberEnvelope
            ' TrackNew returns only after the user finishes dragging. If it returns Nothing, the
            ' method exits before any layer is read or any operation is started.
            pExt = pRubberEnv.TrackNew(pMxDoc.ActiveView.ScreenDisplay, Nothing)
            pointerClicked = False
            If pExt Is Nothing Then
                Exit Sub
            End If
            pFLayer = pEditLayer.CurrentLayer
            pFClass = pFLayer.FeatureClass
            pGeoDataSet = pFClass

            pSpatRef = pGeoDataSet.SpatialReference

            ' TrackNew returns the rectangle in map coordinates. It is tagged with the map's
            ' spatial reference first so that Project has a source system, and projecting it puts
            ' it in the feature class's coordinates for the query and the tolerance.
            pExt.SpatialReference = pMap.SpatialReference
            pExt.Project(pSpatRef)


            dblTolerance = GeoHelper.ET_GetMinSnappingTolerance(pExt, pFClass, pSpatRef, ResourceStrings.GetString(266))
            ' A tolerance of 1 or less ends the tool quietly before StartOperation, so nothing is
            ' edited and no undo entry is created.
            If dblTolerance <= 1 Then
                Exit Sub
            End If
            'A Carto Object that implements a paint operation without an erase
            'to highlight parts of the map display when displaying edit sketches,
            'snapping hit tests, or invalid areas.

            pArea = pExt
            pInvalidArea = New InvalidArea

            'Initialize invalid area dislay's screen display of the edit window
            pInvalidArea.Display = pEditor.Display

            ' The edit operation opens only after the rectangle, projection and tolerance checks
            ' have passed, so an early exit above never leaves an open operation. Every edit the
            ' runner makes falls into the single undo step closed by StopOperation below.
            pEditor.StartOperation()
            bOperationStarted = True
            pFeatCursQ = GeoHelper.GetFeatureCursor(pExt, pFClass, pSpatRef, ResourceStrings.GetString(266), ResourceStrings.GetString(474))
            'Changing Cursor Shape on the Fly
            pMoveCursor = New MouseCursor
            pMoveCursor.SetCursor(2)
            With MapSession.GenFunRunner
                bResult = .ET_RemoveRedundantNodes(pFClass, pFeatCursQ, pSpatRef, pExt, dblTolerance, pInvalidArea, CType(MapSession.MxApplication, AppRef))
            End With

            ' All screen caches are invalidated so every cached layer redraws the area handed to
            ' the runner.
            pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)

            pEditor.StopOperation(ResourceStrings.GetString(48382))
            bOperationStarted = False
            ' The attribute table is refreshed after the operation is stopped, so open tables show
            ' the committed rows.
            TableRefresher.ET_RefreshTable(pFLayer)

        Catch ex As Exception
            Dim er As String()
            er = New String(6) {}
            er(0) = ResourceStrings.GetString(339)
            er(1) = Err.Number
            er(2) = ResourceStrings.GetString(352)
            er(3) = Err.Description
            er(4) = ResourceStrings.GetString(357)
            er(5) = Err.Source
            er(6) = ResourceStrings.GetString(1275)
            MsgBox(String.Concat(er))
            If bOperationStarted Then
                pEditor.AbortOperation()
            End If
        Finally
            ' Only the document, map and feature cursor go through ETReleaseObject. The other
            ' references are just set to Nothing.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pFeatCursQ)

            pEditor = Nothing
            pActiveView = Nothing
            pMoveCursor = Nothing
            pGeoDataSet = Nothing
            pInvalidArea = Nothing
            pRubberEnv = Nothing
            pEditLayer = Nothing
            pApp = Nothing
            pFClass = Nothing
            pMxDoc = Nothing
            pFLayer = Nothing
            pSpatRef = Nothing
            pExt = Nothing
            pArea = Nothing
            pMap = Nothing
        End Try
    End Sub


    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        '---------------------------------------------------------------------------
        '------Purpose: Set the state of the tool, so that mouse up and down
        '------         initiate the correct event.
        '-------------------------------------------------------------------------
        Try
            ''Get the position of the mouse
            m_X = X
            ' Only the last pointer position is stored here.
            m_Y = Y
        Catch ex As Exception
            Dim er As String()
            er = New String(6) {}
            er(0) = ResourceStrings.GetString(339)
            er(1) = Err.Number
            er(2) = ResourceStrings.GetString(352)
            er(3) = Err.Description
            er(4) = ResourceStrings.GetString(357)
            er(5) = Err.Source
            er(6) = ResourceStrings.GetString(4808)
            MsgBox(String.Concat(er))
        End Try
    End Sub


    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub
End Class
End Namespace
