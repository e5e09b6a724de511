' Provides an ArcMap editing tool: the user drags a rectangle, and the features of the current
' edit layer inside it are passed to the shared GenFunRunner's ET_RemoveDupPoints routine with a
' fuzzy distance, all inside one undoable edit operation. OnCreate binds the editor, and the
' editor's start and stop events recompute p_Enable from a license check, which Enabled then
' reports. OnClick caches the focus map's view and display transformation and subscribes to its
' AfterDraw event. OnMouseMove records the pointer position, which OnKeyUp uses to select features
' under the pointer, so OnKeyUp depends on OnClick having run first.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports Support

Namespace EvdaTo
<ComClass(ETRemoveDupPoints.ClassId, ETRemoveDupPoints.InterfaceId, ETRemoveDupPoints.EventsId), ProgId("RenveTia10.ETRemoveDupPoints")> _
Public NotInheritable Class ETRemoveDupPoints
    Inherits BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs identify the class, interface and event interface to COM, so changing them
    ''' breaks any existing registration of this tool.
    ''' </summary>
    Public Const ClassId As String = "2d0a16aa-9543-4c76-8365-f4f4e075c95e"
    Public Const InterfaceId As String = "71a9ced9-2ebc-474d-8ef7-7d1d3e13010f"
    Public Const EventsId As String = "d5fde997-68c9-4f5f-bf0e-0befebafc815"
#End Region

    Private m_pEditor As IEditor

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses on RefreshEnabled and RefreshAll fire; it is set
    ''' from m_pEditor in OnCreate.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor

    ''' <summary>
    ''' Assigned the focus map in OnClick; until then pScreenDisplay_AfterDraw receives no events.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map


    '---------------------变量定义------------------'
    Private p_Enable As Boolean
    ''' <summary>
    ''' AfterDraw refreshes the view only while this equals resource text 94 and then switches it to
    ''' text 101, so a pending refresh runs once and the refresh's own redraw does not trigger
    ''' another.
    ''' </summary>
    Private m_refreshState As String
    Private m_activeView As IActiveView
    Private m_displayTransformation As IDisplayTransformation
    Private pScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' Last pointer position in screen pixels, written by OnMouseMove and turned into a map point
    ''' by OnKeyUp.
    ''' </summary>
    Private intCurX As Integer, IntCurY As Integer
    Private bIsDrawing As Boolean
    'end--------------'

    Private Shared m_instanceList As New List(Of WeakReference)

    Public Sub New()
        ' The list is shared by all instances, so additions are locked. Weak references let
        ' instances be tracked without keeping them alive.
        SyncLock m_instanceList
            m_instanceList.Add(New WeakReference(Me))
        End SyncLock

        MyBase.m_category = ResourceStrings.GetText(71)      'localizable text 
        MyBase.m_caption = ResourceStrings.GetText(59423)    'localizable text 
        MyBase.m_message = ResourceStrings.GetText(59470)    'localizable text
        MyBase.m_toolTip = ResourceStrings.GetText(59470)    'localizable text
        MyBase.m_name = ResourceStrings.GetText(59606)       'unique id, non-localizable
        MyBase.m_helpID = 1049
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.delete_dup_points

        ' If the cursor resource cannot be loaded, the error is swallowed and the tool keeps the
        ' default cursor.
        Try
            Dim Res As System.IO.Stream = New System.IO.MemoryStream(ImageResources.Select_Rect_ET)
            Me.m_cursor = New System.Windows.Forms.Cursor(Res)
        Catch ex As System.Exception
        End Try

    End Sub

    ''' <summary>
    ''' Runs during COM registration of the assembly and adds this type under the command key built
    ''' by RegasMxCommand.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        RegasMxCommand(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        UnregasMxCommand(registerType)
    End Sub

    Private Shared Sub RegasMxCommand(ByVal o As Type)
        Dim strKey As String
        ' The key is a resource format string filled with the type's GUID, and the same key is
        ' built for unregistering so the two stay symmetric.
        strKey = String.Format(ResourceStrings.GetText(1), o.GUID)
        MxCommands.Register(strKey)
    End Sub

    Private Shared Sub UnregasMxCommand(ByVal o As Type)
        Dim strKey As String
        strKey = String.Format(ResourceStrings.GetText(1), o.GUID)
        MxCommands.Unregister(strKey)
    End Sub

    ''' <summary>
    ''' 重写OnCreate方法，在工具被装载于应用程序时执行一些初始化动作。
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' A null hook leaves m_enabled untouched; a hook that is not ArcMap disables the tool.
            If Not hook Is Nothing Then
                'Disable if it is not ArcMap
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = hook
                    m_pEditor = EditorAccess.GetEditor()
                    m_pEditorEvents = m_pEditor
                    MyBase.m_enabled = p_Enable
                Else
                    MyBase.m_enabled = False
                End If

            End If

        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetText(71))
        End Try
    End Sub

    ''' <summary>
    ''' Returns p_Enable directly, so enablement follows the license checks made on editor start and
    ''' stop rather than the m_enabled value set in OnCreate.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return p_Enable
        End Get
    End Property

    ''' <summary>
    ''' 连续编辑时工具是否可用
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RefreshEnabled() Handles m_pEditorEvents.OnStartEditing
        ' On start of editing a failed license check disables the tool, and any exception also
        ' forces p_Enable to False.
        Try
            p_Enable = GeoHelper.CheckLicense(ResourceStrings.GetText(1146))
        Catch ex As Exception
            p_Enable = False
            MsgBox(ResourceStrings.GetText(339) & Err.Number & _
                  ResourceStrings.GetText(352) & Err.Description & _
                  ResourceStrings.GetText(357) & Err.Source & _
                  ResourceStrings.GetText(4546))
        End Try
    End Sub

    Private Sub RefreshAll() Handles m_pEditorEvents.OnStopEditing
        ' On stop of editing the license is checked again; if this throws, p_Enable keeps its
        ' previous value.
        Try
            p_Enable = GeoHelper.CheckLicense(ResourceStrings.GetText(1146))
        Catch ex As Exception
            MsgBox(ResourceStrings.GetText(339) & Err.Number & _
                  ResourceStrings.GetText(352) & Err.Description & _
                  ResourceStrings.GetText(357) & Err.Source & _
                  ResourceStrings.GetText(4629))
        End Try
    End Sub

    Private Sub pScreenDisplay_AfterDraw(ByVal Display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            If m_refreshState = ResourceStrings.GetText(94) Then
                m_activeView.Refresh()
                m_refreshState = ResourceStrings.GetText(101)
            End If
        Catch ex As Exception
            MsgBox(ResourceStrings.GetText(339) & Err.Number & _
                  ResourceStrings.GetText(352) & Err.Description & _
                  ResourceStrings.GetText(357) & Err.Source & _
                  ResourceStrings.GetText(4698))

        End Try
    End Sub

    Public Overrides Sub OnClick()
        Dim pApp As IApplication
        Dim pMxDocument As IMxDocument
        pApp = MapSession.MxApplication
        pMxDocument = pApp.Document
        ' Caches the focus map as the active view; OnKeyUp and the AfterDraw handler rely on these
        ' fields being set here.
        m_activeView = pMxDocument.FocusMap
        m_displayTransformation = m_activeView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = pMxDocument.FocusMap
        pScreenDisplay = m_activeView.ScreenDisplay

    End Sub

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        '-------------定义变量-------------'
        Dim dblValue As Double
        Dim pChoiceDialog As New ChoiceWithOptionsDialog
        '-----End-----------------------'
        Try
            Dim pTempEnv As IEnvelope
            ' Converts the pointer position stored by OnMouseMove to map coordinates. This fails
            ' if OnClick has not yet set m_displayTransformation, and that error is reported by
            ' the Catch.
            Dim pPoint_x As IPoint = m_displayTransformation.ToMapPoint(intCurX, IntCurY)
            pTempEnv = pPoint_x.Envelope

            pTempEnv.Expand(1.1, 1.1, True)

            ' Only the S key acts; every other key falls through without effect.
            Select Case keyCode
                Case Keys.S
                    dblValue = MapHelpers.SelectFeaturesInEnvelope(pTempEnv)
            End Select
        Catch ex As Exception
            MsgBox(Err.Description & ResourceStrings.GetText(106))
        End Try
    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        '---------变量定义-------'
        Dim pMxDocument As IMxDocument = Nothing
        Dim pFeatureLayer As IFeatureLayer
        Dim pFeatureCursor As IFeatureCursor = Nothing, pMap As IMap = Nothing
        Dim pActiveView As IActiveView
        Dim pSpatialReference As ISpatialReference
        Dim pEnv As IEnvelope
        Dim pGeoDataSet As IGeoDataset, pMouseCursor As IMouseCursor, pApp As IApplication

        Dim pRubberEnv As IRubberBand
        Dim pEditor As IEditor
        Dim pEditLayers As IEditLayers
        Dim pFeatureClass As IFeatureClass
        '-------- End--------------'
        Dim dblFuzzyDistance As Double
        Dim bReturn As Boolean
        Dim lngCount As Integer
        Dim pArea As IArea
        Dim pInvalidArea As IInvalidArea
        Dim pAppRef As AppRef
        Dim bIsWork As Boolean
        Dim pErr As String()
        Dim objRelease As Object
        Dim bInOperation As Boolean = False
        Try
            ' The runner is created lazily on first use and then shared through MapSession by
            ' later calls.
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRun

            pEditor = EditorAccess.GetEditor()
            bIsDrawing = True
            bIsWork = MapHelpers.IsEditing(pEditor)
            pApp = MapSession.MxApplication
            pMxDocument = pApp.Document
            pMap = pMxDocument.FocusMap
            pActiveView = pMap
            pEditLayers = pEditor

            '拉框
            pRubberEnv = New RubberEnvelope
            ' TrackNew blocks while the user drags. A Nothing result means no rectangle was drawn,
            ' and the method leaves before any edit starts.
            pEnv = pRubberEnv.TrackNew(pActiveView.ScreenDisplay, Nothing)
            bIsDrawing = False
            If pEnv Is Nothing Then Exit Sub
            pFeatureLayer = pEditLayers.CurrentLayer
            pFeatureClass = pFeatureLayer.FeatureClass

            ' A setting of zero or less falls back to a default distance derived from the feature
            ' class.
            dblFuzzyDistance = SettingsAccessor.Settings.Fuzzy
            If dblFuzzyDistance <= 0 Then

                dblFuzzyDistance = MapHelpers.GetDefaultFuzzyDistance(pFeatureClass)

            End If
            pGeoDataSet = pFeatureClass
            pSpatialReference = pGeoDataSet.SpatialReference
            ' The rubber band rectangle is in the map's spatial reference. It is tagged with it
            ' and then projected to the feature class's reference, so the count and the query run
            ' in the data's coordinates.
            pEnv.SpatialReference = pMap.SpatialReference
            pEnv.Project(pSpatialReference)

            lngCount = GeoHelper.CountFeaturesInEnvelope(pEnv, pFeatureClass, pSpatialReference, ResourceStrings.GetText(266))
            ' An empty selection returns here, before StartOperation, so no empty operation is
            ' opened.
            If lngCount <= 0 Then Exit Sub
            pArea = pEnv

            ' The fuzzy distance is converted between the feature class's and the map's spatial
            ' references at the rectangle's centroid, so it is expressed in the units the removal
            ' routine expects.
            dblFuzzyDistance = MapHelpers.ConvertDistance(pArea.Centroid, dblFuzzyDistance, pSpatialReference, pMap.SpatialReference)

            ' Collects the screen regions the removal routine reports as changed, bound to the
            ' editor's display.
            pInvalidArea = New InvalidArea
            pInvalidArea.Display = pEditor.Display
            pEditor.StartOperation()
            ' Set right after StartOperation so the Catch aborts only an operation that was
            ' actually opened.
            bInOperation = True
            pFeatureCursor = GeoHelper.GetFeatureCursor(pEnv, pFeatureClass, pSpatialReference, ResourceStrings.GetText(266), ResourceStrings.GetText(474))

            '增加鼠标的等待状态
            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)

            pAppRef = MapSession.MxApplication
            ' The count from CountFeaturesInEnvelope is passed along with a cursor built from the
            ' same envelope, feature class and where text (resource 266).
            bReturn = MapSession.GenFunRunner.ET_RemoveDupPoints(pFeatureClass, pFeatureCursor, lngCount, pInvalidArea, dblFuzzyDistance, pAppRef)
            ' Invalidating all screen caches redraws every area recorded during the edit.
            pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)
            ' Commits all changes made by the removal routine as a single undo step.
            pEditor.StopOperation(ResourceStrings.GetText(14612))
            bInOperation = False
            ' Refreshes the layer's attribute table view so it shows the edited features.
            TableRefresher.ET_RefreshTable(pFeatureLayer)
        Catch ex As Exception
            pErr = {ResourceStrings.GetText(339), CStr(Err.Number), ResourceStrings.GetText(352), Err.Description, ResourceStrings.GetText(357), Err.Source, ResourceStrings.GetText(1275)}
            ' Rolls back partial edits so a failure inside the routine leaves no half-applied
            ' operation.
            If bInOperation Then pEditor.AbortOperation()
            MsgBox(String.Concat(pErr))
        Finally
            ' The document, map and cursor are released in every path, including early Exit Sub,
            ' where the cursor may still be Nothing.
            objRelease = pMxDocument
            MapHelpers.ETReleaseObject(objRelease)
            objRelease = pMap
            MapHelpers.ETReleaseObject(objRelease)
            objRelease = pFeatureCursor
            MapHelpers.ETReleaseObject(objRelease)
            pEditor = Nothing
            pActiveView = Nothing
            pEnv = Nothing
            pRubberEnv = Nothing
            pEditLayers = Nothing
            pFeatureLayer = Nothing
            pFeatureClass = Nothing
            pSpatialReference = Nothing
            pInvalidArea = Nothing
            pMouseCursor = Nothing
            pGeoDataSet = Nothing
        End Try
    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            ' Only stores the position; OnKeyUp reads it later.
            intCurX = X
            IntCurY = Y
        Catch ex As Exception
            MsgBox(ResourceStrings.GetText(339) & Err.Number & _
            ResourceStrings.GetText(352) & Err.Description & _
            ResourceStrings.GetText(357) & Err.Source & _
            ResourceStrings.GetText(4808))
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub
End Class
End Namespace
