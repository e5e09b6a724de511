' Provides an ArcMap tool that flips the current edit layer's features lying inside a rectangle
' the user drags on the map. OnCreate stores the application and subscribes to the active editor's
' start and stop events, and those handlers set m_bEnabled, which Enabled returns. OnClick caches
' the focus map, its screen display and transformation, and subscribes to the map's AfterDraw.
' Each mouse press tracks an envelope, projects it into the layer's spatial reference, then counts
' and fetches the features inside and hands them to GenFunRunner.ET_Flip in one editor operation,
' which is aborted if anything throws.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports System.Runtime.InteropServices
Imports System.IO

Namespace EvdaTo
<ComClass(ETFlip.ClassId, ETFlip.InterfaceId, ETFlip.EventsId)> _
<ProgId("RenveTia10.ETFlip")> _
Public NotInheritable Class ETFlip
    Inherits BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' Fixed COM identity of the tool; the registration functions key the ArcMap category entry on
    ''' the type's GUID, so changing these makes ArcMap see a different command.
    ''' </summary>
    Public Const ClassId As String = "09044029-0589-4f52-886a-194ad932cdc4"
    Public Const InterfaceId As String = "867ceb76-4e3d-409e-a237-0c6c85e108b5"
    Public Const EventsId As String = "16290e6e-9569-4589-9527-149f0d79c35d"
#End Region

    Public Sub New()
        MyBase.New()

        ' All user-visible text comes from the resource table by number; category 71 is also used
        ' as the message box title in OnCreate.
        MyBase.m_category = Support.ResourceStrings.GetString(71)   ' localizable text
        MyBase.m_caption = Support.ResourceStrings.GetString(33092)   ' localizable text
        MyBase.m_message = Support.ResourceStrings.GetString(42496)   ' localizable text
        MyBase.m_toolTip = Support.ResourceStrings.GetString(42654)   ' localizable text
        MyBase.m_name = Support.ResourceStrings.GetString(42966)   ' localizable text
        Try
            MyBase.m_helpID = 1007
        Catch
        End Try

        MyBase.m_helpFile = Support.MapSession.HelpFilePath
        MyBase.m_bitmap = Support.ImageResources.flip1

        ' The cursor is read from an embedded image through a stream; if the bytes are not valid
        ' cursor data the exception is swallowed, m_cursor keeps its earlier value and the tool
        ' still loads.
        Try
            Dim mstream As New MemoryStream(Support.ImageResources.Select_Rect_ET)
            m_cursor = New System.Windows.Forms.Cursor(mstream)
        Catch ex As System.Exception
        End Try
    End Sub

    Private m_editor As ESRI.ArcGIS.Editor.IEditor

    ''' <summary>
    ''' Occurs when this tool is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' A Nothing hook leaves m_enabled untouched, while a hook that is not ArcMap disables the
        ' tool; any failure is shown with the category text as title.
        Try
            If hook Is Nothing Then Exit Sub
            If TypeOf (hook) Is IMxApplication Then
                Support.MapSession.MxApplication = CType(hook, IMxApplication)

                m_editor = Support.EditorAccess.GetActiveEditor()
                ' Assigning the WithEvents field is what attaches Interroga_Def_Flip and
                ' Disabilita_Def_Flip to the editor's OnStartEditing and OnStopEditing; no handler
                ' can run before this line.
                m_pEditorEvents = CType(m_editor, ESRI.ArcGIS.Editor.Editor)
                ' This copies the flag as it is now. Enabled reads m_bEnabled directly, so
                ' later changes to that field still reach the UI.
                Me.m_enabled = m_bEnabled
            Else
                Me.m_enabled = False
            End If

        Catch ex As System.Exception
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, Support.ResourceStrings.GetString(71))
        End Try

    End Sub

    ''' <summary>
    ''' Written only by the two editing event handlers and returned by Enabled; defaults to False.
    ''' </summary>
    Dim m_bEnabled As Boolean
    ''' <summary>
    ''' On start of editing the tool becomes available only if IsCommandRegistered reports the
    ''' command named by resource 3078; any error disables it and shows the error number,
    ''' description and source.
    ''' </summary>
    Private Sub Interroga_Def_Flip() Handles m_pEditorEvents.OnStartEditing
        Try
            m_bEnabled = Support.GeoHelper.IsCommandRegistered(Support.ResourceStrings.GetString(3078))
        Catch
            m_bEnabled = False
            MsgBox(Support.ResourceStrings.GetString(339) & _
            Err.Number & Support.ResourceStrings.GetString(352) & Err.Description & _
            Support.ResourceStrings.GetString(357) & Err.Source & _
            Support.ResourceStrings.GetString(4546))
        End Try
    End Sub

    ''' <summary>
    ''' On stop of editing the same check is repeated rather than forcing False, so availability
    ''' afterwards follows that check; on error the previous value is kept.
    ''' </summary>
    Private Sub Disabilita_Def_Flip() Handles m_pEditorEvents.OnStopEditing
        Try
            m_bEnabled = Support.GeoHelper.IsCommandRegistered(Support.ResourceStrings.GetString(3078))
        Catch
            Dim answer As MsgBoxResult = MsgBox(Support.ResourceStrings.GetString(339) & _
            Err.Number & Support.ResourceStrings.GetString(352) & Err.Description & _
            Support.ResourceStrings.GetString(357) & Err.Source & _
            Support.ResourceStrings.GetString(4629))
        End Try
    End Sub
    ''' <summary>
    ''' Assigning these WithEvents fields (in OnCreate and OnClick) subscribes the handlers;
    ''' reassigning the map moves the AfterDraw subscription to the new map.
    ''' </summary>
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    Private WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map

    Dim myView As ESRI.ArcGIS.Carto.IActiveView
    Dim myTransformation As IDisplayTransformation
    Dim SD As IScreenDisplay

    'screen properties
    Dim Xscreen As Integer
    Dim Yscreen As Integer

    Dim StopPaint As String
#Region "Overridden Class Methods"

    ''' <summary>
    ''' Runs after every draw phase of the focus map. When StopPaint holds resource string 94 the
    ''' whole view is refreshed once and StopPaint is switched to resource string 101; that switch
    ''' is what keeps the following AfterDraw from refreshing again. Needs myView, which OnClick
    ''' sets.
    ''' </summary>
    Private Sub my_refresh(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw

        Try
            If StopPaint = Support.ResourceStrings.GetString(94) Then

                Me.myView.Refresh()
                StopPaint = Support.ResourceStrings.GetString(101)

            End If
        Catch

            MsgBox(Support.ResourceStrings.GetString(339) & _
            Err.Number & Support.ResourceStrings.GetString(352) & Err.Description & _
            Support.ResourceStrings.GetString(357) & Err.Source & Support.ResourceStrings.GetString(4698), MsgBoxStyle.OkOnly)
        End Try

    End Sub

    ''' <summary>
    ''' OnClick
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim mxapp As ESRI.ArcGIS.Framework.IApplication = Support.MapSession.MxApplication

        Dim mxdoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = mxapp.Document
        myView = mxdoc.FocusMap
        myTransformation = myView.ScreenDisplay.DisplayTransformation
        Me.m_pActiveViewEvents = DirectCast(mxdoc.FocusMap, ESRI.ArcGIS.Carto.Map)

        SD = myView.ScreenDisplay

    End Sub

    ''' <summary>
    ''' Occurs when this tool is keyed up inside a mapcontrol
    ''' </summary>
    ''' <param name="keyCode">Key code that identifies the key that was pressed</param>
    ''' <param name="shift">Indicates the state of the shift key</param>
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    ''' <summary>
    ''' Occurs when this tool is keyed down inside a mapcontrol
    ''' </summary>
    ''' <param name="keyCode">Key code that identifies the key that was pressed</param>
    ''' <param name="shift">Indicates the state of the shift key</param>
    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    ''' <summary>
    ''' True only while the rubber envelope is being dragged in OnMouseDown.
    ''' </summary>
    Private m_isTracking As Boolean

    ''' <summary>
    ''' Tracks a rectangle on the map and flips the features of the current edit layer inside it
    ''' </summary>
    ''' <param name="Button">Mouse Button</param>
    ''' <param name="Shift">Shift state</param>
    ''' <param name="X">X value of the point where user clicks</param>
    ''' <param name="Y">Y value of the point where user clicks</param>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = Nothing
        Dim pMap As ESRI.ArcGIS.Carto.IMap = Nothing
        Dim pFeatCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing

        Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView
        Dim pEditLayers As ESRI.ArcGIS.Editor.IEditLayers
        Dim pEditor As ESRI.ArcGIS.Editor.IEditor
        Dim pEnv As ESRI.ArcGIS.Geometry.IEnvelope
        Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFeatLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pInvalidArea As ESRI.ArcGIS.Geodatabase.IInvalidArea
        Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
        Dim pRubberBand As ESRI.ArcGIS.Display.IRubberBand
        Dim pSpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pArea As ESRI.ArcGIS.Geometry.IArea

        Dim CheckMisure As Integer
        Dim opAperta As Boolean = False

        Try
            ' GenFunRunner is shared session state, created here on first use.
            If Support.MapSession.GenFunRunner Is Nothing Then Support.MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass

            pEditor = Support.EditorAccess.GetActiveEditor()

            m_isTracking = True

            Dim ancoraNOclic As Boolean
            ancoraNOclic = Support.MapHelpers.CheckIsManualOperation(pEditor)

            Dim pApp As ESRI.ArcGIS.Framework.IApplication = Support.MapSession.MxApplication
            pMxDoc = CType(pApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            pMap = pMxDoc.FocusMap
            pActiveView = CType(pMap, ESRI.ArcGIS.Carto.IActiveView)
            pEditLayers = CType(pEditor, ESRI.ArcGIS.Editor.IEditLayers)

            ' TrackNew blocks until the drag ends and returns the rectangle in map units; a
            ' Nothing result ends the click before any editing starts.
            pRubberBand = New ESRI.ArcGIS.Display.RubberEnvelope
            pEnv = CType(pRubberBand.TrackNew(pMxDoc.ActiveView.ScreenDisplay, Nothing), ESRI.ArcGIS.Geometry.IEnvelope)

            m_isTracking = False

            ' Exit Sub inside Try still runs the Finally block, so the document, map and cursor
            ' are released on every early return.
            If pEnv Is Nothing Then Exit Sub

            pFeatLayer = pEditLayers.CurrentLayer
            pFC = pFeatLayer.FeatureClass
            pGeoDataset = CType(pFC, ESRI.ArcGIS.Geodatabase.IGeoDataset)
            pSpatialReference = pGeoDataset.SpatialReference
            ' The envelope is tagged with the map's spatial reference and then projected into the
            ' feature class's own, so the queries compare it with stored coordinates; a map in a
            ' projected system over geographic data gets a rectangle in degrees.
            pEnv.SpatialReference = pMap.SpatialReference
            pEnv.Project(pSpatialReference)

            ' Counting first means zero or a negative result leaves before any operation opens, so
            ' no empty undo entry is made; the same count later goes to ET_Flip.
            CheckMisure = Support.GeoHelper.CountFeatures(pEnv, pFC, pSpatialReference, Support.ResourceStrings.GetString(266))

            If CheckMisure <= 0 Then Exit Sub
            pArea = CType(pEnv, ESRI.ArcGIS.Geometry.IArea)

            ' The invalid area draws on the editor's display; it is handed to ET_Flip and then
            ' invalidated in all screen caches to redraw.
            pInvalidArea = New ESRI.ArcGIS.Carto.InvalidArea
            pInvalidArea.Display = pEditor.Display

            ' Until StopOperation every change forms one undoable edit; opAperta records that it
            ' is open so the Catch aborts only then.
            pEditor.StartOperation()
            opAperta = True

            ' Uses the same envelope, class, spatial reference and resource 266 as the count, so
            ' the cursor matches the counted features.
            pFeatCursor = Support.GeoHelper.GetFeatureCursor(pEnv, pFC, pSpatialReference, Support.ResourceStrings.GetString(266), Support.ResourceStrings.GetString(474))

            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
            pMouseCursor.SetCursor(2)

            ancoraNOclic = Support.MapSession.GenFunRunner.ET_Flip(pFeatCursor, CheckMisure, pInvalidArea, CType(Support.MapSession.MxApplication, ESRI.ArcGIS.Framework.AppRef))

            pInvalidArea.Invalidate(CShort(ESRI.ArcGIS.Display.esriScreenCache.esriAllScreenCaches))

            ' Commits the flip under the undo name from resource 42481, then refreshes the layer's
            ' attribute table.
            pEditor.StopOperation(Support.ResourceStrings.GetString(42481))
            opAperta = False

            Support.TableRefresher.ET_RefreshTable(pFeatLayer)

        Catch ex As System.Exception
            Dim answer As MsgBoxResult = MsgBox(Support.ResourceStrings.GetString(339) & _
            Err.Number & Support.ResourceStrings.GetString(352) & Err.Description & _
            Support.ResourceStrings.GetString(357) & Err.Source & Support.ResourceStrings.GetString(1275))
            ' The error is shown first, then any open operation is rolled back, discarding partial
            ' flips.
            If opAperta Then pEditor.AbortOperation()

        Finally
            Support.MapHelpers.ETReleaseObject(pMxDoc)
            Support.MapHelpers.ETReleaseObject(pMap)
            Support.MapHelpers.ETReleaseObject(pFeatCursor)
            pEditor = Nothing
            pActiveView = Nothing
            pEnv = Nothing
            pRubberBand = Nothing
            pEditLayers = Nothing
            pFeatLayer = Nothing
            pFC = Nothing
            pSpatialReference = Nothing
            pInvalidArea = Nothing
            pMouseCursor = Nothing
            pGeoDataset = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Only records the latest pointer position in screen pixels.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            Xscreen = X
            Yscreen = Y

        Catch ex As System.Exception
            Dim answer As MsgBoxResult = MsgBox(Support.ResourceStrings.GetString(339) & _
            Err.Number & Support.ResourceStrings.GetString(352) & Err.Description & _
            Support.ResourceStrings.GetString(357) & Err.Source & Support.ResourceStrings.GetString(4808))
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

    ''' <summary>
    ''' Returns False until one of the query routines has set m_bEnabled.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bEnabled
        End Get
    End Property
#End Region

#Region "COM Registration Function(s)"
    <ComVisible(False), ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComVisible(False), ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' The key is resource string 1 formatted with the type's GUID, registered in ArcMap's
    ''' MxCommands category so the tool is listed as a command.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(Support.ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(Support.ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

End Class
End Namespace
