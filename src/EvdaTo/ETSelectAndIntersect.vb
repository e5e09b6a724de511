' Provides an ArcMap editor tool: the user drags a rectangle over the current edit layer, and the
' features inside it are handed to a shared runner inside one undoable edit operation. COM
' registration places the class in an ArcMap command category. OnCreate hooks the editor's events,
' and their start and stop handlers set Enabled from a license check, so the tool stays disabled
' until the first start-editing event. OnClick caches the focus map's view and display
' transformation and subscribes to its draw events, while OnMouseMove records the pointer position
' that OnKeyUp turns into map coordinates. OnMouseDown does not use those cached fields; it reads
' the map, editor and settings afresh on each press.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports GenFunRuntime
Imports Support

Namespace EvdaTo
''' <summary>
''' The three GUIDs here are repeated as ClassId, InterfaceId and EventsId below, so a change to one
''' must be made in both places. The ProgId is the name COM clients use to create the tool.
''' </summary>
<ComClass("0db6cc66-b35b-4ebe-8aba-6d361b8f4254", "5b73237b-e506-4f93-a496-1043019a88c6", "7d7cb9a4-2e4e-431f-ab75-31bf98bd39fa"), _
ProgId("RenveTia10.ETSelectAndIntersect")> _
Public NotInheritable Class ETSelectAndIntersect : Inherits BaseTool

#Region "Class Constant Declarations"
    Public Const ClassId As String = "0db6cc66-b35b-4ebe-8aba-6d361b8f4254"
    Public Const InterfaceId As String = "5b73237b-e506-4f93-a496-1043019a88c6"
    Public Const EventsId As String = "7d7cb9a4-2e4e-431f-ab75-31bf98bd39fa"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The registry key is a resource format string with the type's GUID filled in, so
        ' registration and unregistration build the same key for the same class.
        Dim regKey As String = String.Format(ResourceStrings.TextStr(1), registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(ResourceStrings.TextStr(1), registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' Fetched once in OnCreate. m_pEditorEvents holds the same object cast to the Editor coclass
    ''' so that WithEvents can wire the start and stop editing handlers.
    ''' </summary>
    Private m_Editor As IEditor
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' Reassigned on every OnClick, which moves the AfterDraw subscription to whichever map has
    ''' focus at that moment.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map
    ''' <summary>
    ''' Backs Enabled and stays False until an editor start-editing event runs the license check.
    ''' </summary>
    Private m_bEnabled As Boolean
    Private sondStatus As String
    Private m_ActiveView As IActiveView
    Private m_DisplayTransformation As IDisplayTransformation
    Private m_ScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' Last pointer position in screen pixels, written by OnMouseMove and read by OnKeyUp.
    ''' </summary>
    Private m_X As Integer
    Private m_Y As Integer
    ''' <summary>
    ''' Set True before the rubber envelope is tracked in OnMouseDown, and cleared when tracking
    ''' returns or the security check fails.
    ''' </summary>
    Private m_RubberLayerEnvelope As Boolean

    Public Sub New()
        Dim oStream As MemoryStream

        MyBase.m_category = ResourceStrings.TextStr(71)
        MyBase.m_caption = ResourceStrings.TextStr(33092)
        MyBase.m_message = ResourceStrings.TextStr(51389)
        MyBase.m_toolTip = ResourceStrings.TextStr(51510)
        MyBase.m_name = ResourceStrings.TextStr(33625)
        MyBase.m_helpID = 1004
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.intersect2
        ' A cursor that fails to load is ignored, so the tool keeps the default pointer instead of
        ' failing to construct.
        Try
            oStream = New MemoryStream(ImageResources.Select_Rect_ET)
            MyBase.m_cursor = New System.Windows.Forms.Cursor(oStream)
        Catch ex As Exception
        End Try

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' A Nothing hook leaves m_enabled untouched, and any hook that is not an ArcMap
            ' application disables the tool.
            If Not (hook Is Nothing) Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = CType(hook, IMxApplication)
                    ' In ArcMap, return the IEditor for the current session
                    m_Editor = EditorAccess.GetEditor()
                    ' In ArcMap, use the IEditor to get access to the IEditEvents_Event interface
                    ' This is used to set the Enabled property and for operations/edit task events
                    m_pEditorEvents = CType(m_Editor, Editor)
                    ' m_bEnabled is normally still False at this point, so the tool starts
                    ' disabled.
                    MyBase.m_enabled = m_bEnabled
                Else
                    MyBase.m_enabled = False
                End If
            End If
        Catch ex As Exception
            MsgBox(Err.Description, , ResourceStrings.TextStr(71))
        End Try

    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bEnabled
        End Get
    End Property


    ''' <summary>
    ''' Every new edit session repeats the license check. An exception disables the tool and reports
    ''' the error.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing

        Try

            m_bEnabled = GeoHelper.CheckLicense(ResourceStrings.TextStr(3078))

        Catch
            m_bEnabled = False
            MsgBox(ResourceStrings.TextStr(339) & Err.Number & ResourceStrings.TextStr(352) & Err.Description & ResourceStrings.TextStr(357) & Err.Source & ResourceStrings.TextStr(4546))
        End Try

    End Sub


    ''' <summary>
    ''' Unlike the start handler, a failure here leaves m_bEnabled at its previous value.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing

        Try
            m_bEnabled = GeoHelper.CheckLicense(ResourceStrings.TextStr(3078))
        Catch ex As Exception
            MsgBox(ResourceStrings.TextStr(339) & Err.Number & ResourceStrings.TextStr(352) & Err.Description & ResourceStrings.TextStr(357) & Err.Source & ResourceStrings.TextStr(4629))
        End Try

    End Sub


    Private Sub m_pActiveViewEvents_AfterDraw(ByVal Display As IDisplay, ByVal viewDrawPhase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            If sondStatus = ResourceStrings.TextStr(94) Then 'Seten eines Symbols Steht Noch aus
                ' Refresh schedules another draw and therefore another AfterDraw. Because
                ' sondStatus is changed to a different value, that later pass skips this block and
                ' the view refreshes once instead of looping.
                m_ActiveView.Refresh()
                sondStatus = ResourceStrings.TextStr(101)
            End If
        Catch ex As Exception
            MsgBox(ResourceStrings.TextStr(339) & Err.Number & ResourceStrings.TextStr(352) & Err.Description & ResourceStrings.TextStr(357) & Err.Source & ResourceStrings.TextStr(4698))
        End Try
    End Sub


    ''' <summary>
    ''' OnKeyUp and m_pActiveViewEvents_AfterDraw use m_ActiveView and m_DisplayTransformation, so before the
    ''' first click those calls fail inside their Try blocks.
    ''' </summary>
    Public Overrides Sub OnClick()

        Dim pMxApplication As IMxDocument
        Dim pApplication As IApplication

        'hier wird m_ActiveView gesetzt
        pApplication = CType(MapSession.MxApplication, IApplication)
        pMxApplication = CType(pApplication.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
        m_ActiveView = CType(pMxApplication.FocusMap, IActiveView)

        ' fuer die Berechnung der Punktetrasformation
        m_DisplayTransformation = m_ActiveView.ScreenDisplay.DisplayTransformation

        ' Assigning the WithEvents field detaches the AfterDraw handler from the previous map and
        ' attaches it to this one.
        m_pActiveViewEvents = CType(pMxApplication.FocusMap, Map)

        ' we need the ScreenDisplay for the Rubberband
        m_ScreenDisplay = m_ActiveView.ScreenDisplay

    End Sub


    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

        Dim dFangAbstand As Double
        Dim pEnv As IEnvelope
        Dim pPoint As IPoint
        Dim oRegistry As New ChoiceWithOptionsDialog

        Try
            ' Converts the last recorded pixel position into map units with the current display
            ' transformation, which gives the search envelope around the pointer.
            pPoint = m_DisplayTransformation.ToMapPoint(m_X, m_Y)
            pEnv = pPoint.Envelope
            ' With asRatio True, the envelope is scaled by ten percent about its centre rather
            ' than grown by 1.1 map units.
            pEnv.Expand(1.1, 1.1, True)

            If keyCode = Keys.S Then
                dFangAbstand = MapHelpers.ET_Find_RT_Bias(pEnv)
            End If

        Catch ex As Exception
            MsgBox(Err.Description & ResourceStrings.TextStr(106))
        End Try
    End Sub


    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub


    ''' <summary>
    ''' Selekiert und intersectet
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim pActView As IActiveView
        Dim pEd As IEditor
        Dim pFeatLayer As IFeatureLayer
        Dim pFeatClass As IFeatureClass
        Dim pGeoDS As IGeoDataset
        Dim pMxDoc As IMxDocument = Nothing
        Dim pEditLayers As IEditLayers
        Dim pEnv As IEnvelope
        Dim pRubberEnv As IRubberBand
        Dim psr As ISpatialReference
        Dim pMapSR As ISpatialReference
        Dim pMap As IMap = Nothing
        Dim pInvalidArea As IInvalidArea
        Dim pFcursor As IFeatureCursor = Nothing
        Dim pMouseCursor As IMouseCursor
        Dim bAddressOver As Boolean
        Dim dFangAbstand As Double
        Dim featureCount As Integer
        Dim pApp As IApplication
        Dim pAppRef As AppRef
        Dim blnBreak As Boolean
        Dim blnOpStarted As Boolean = False

        Try

            ' The runner is created lazily and kept in MapSession, so later clicks reuse the same
            ' instance.
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New TGTEGenFunRunClass()

            pEd = EditorAccess.GetEditor()
            ' Set flag to disable mouse move actions
            m_RubberLayerEnvelope = True
            ' Despite its name, blnBreak True here means the check passed and work continues.
            ' False ends the click with nothing changed.
            blnBreak = MapHelpers.ET_SecurityCheck(pEd)
            If Not blnBreak Then
                m_RubberLayerEnvelope = False
                Exit Sub
            End If

            pApp = CType(MapSession.MxApplication, IApplication)
            pMxDoc = CType(pApp.Document, IMxDocument)
            pMap = pMxDoc.FocusMap
            pMapSR = pMap.SpatialReference

            pActView = CType(pMap, IActiveView)
            pEditLayers = CType(pEd, IEditLayers)
            pRubberEnv = New RubberEnvelope

            ' TrackNew lets the user drag the rectangle and returns when the drag ends, giving an
            ' envelope in the display's map coordinates.
            pEnv = CType(pRubberEnv.TrackNew(pMxDoc.ActiveView.ScreenDisplay, Nothing), IEnvelope)

            m_RubberLayerEnvelope = False
            ' Without an envelope the click ends before any query or edit operation, so Finally
            ' only releases references.
            If pEnv Is Nothing Then Exit Sub
            ' The editor's current target layer decides which feature class is searched.
            pFeatLayer = pEditLayers.CurrentLayer
            pFeatClass = pFeatLayer.FeatureClass

            ' get the current fuzzy factor from the config file.
            dFangAbstand = SettingsAccessor.Settings.Fuzzy
            ' if the config file does not contain a valid fuzzy factor, calculate one on the fly
            If dFangAbstand <= 0 Then dFangAbstand = MapHelpers.ET_Calc_Fuzzy(pFeatClass)

            pGeoDS = CType(pFeatClass, IGeoDataset)
            ' default output spatial reference is the one of the output feature class
            psr = pGeoDS.SpatialReference

            'Koordinatentransformation, falls die SpatialReference des Kartenfensters
            'und des gew. Layers/Shape ungleich sind.
            pEnv.SpatialReference = pMapSR
            ' The envelope is tagged with the map's reference and then projected into the layer's.
            ' This keeps the spatial queries below in the layer's coordinates even when the map
            ' uses a different system.
            pEnv.Project(psr)

            'featureCount reicht somit schon für die Intersecttabelle 
            '(muss zusammen mit dem ersten WhereClause verwendet werden)
            featureCount = GeoHelper.CountFeatures(pEnv, pFeatClass, psr, ResourceStrings.TextStr(266))

            ' An empty result ends the click before StartOperation, so no empty operation reaches
            ' the undo stack.
            If featureCount <= 0 Then
                Exit Sub
            End If
            Dim pArea2ETArea As IArea
            pArea2ETArea = CType(pEnv, IArea)
            ' The tolerance is recomputed at the envelope centroid from both spatial references,
            ' replacing the value read from settings or derived from the class.
            dFangAbstand = MapHelpers.ET_Calc_Fuzzy(pArea2ETArea.Centroid, dFangAbstand, psr, pMapSR)

            ' create a new invalid area to display all features selected in the start extent instead of highlighting them
            pInvalidArea = New InvalidArea
            ' Binding the invalid area to the editor display means the Invalidate after the run
            ' redraws this extent on that display.
            pInvalidArea.Display = pEd.Display
            'Show Overlaying Feature
            bAddressOver = SettingsAccessor.Settings.AddressOver


            ' All edits made by the runner are grouped into one undoable step. blnOpStarted
            ' records that an operation is open.
            pEd.StartOperation()
            blnOpStarted = True

            ' The cursor uses the same envelope, reference and first filter text as the count
            ' above, so featureCount describes the same set of rows.
            pFcursor = GeoHelper.GetFeatureCursor(pEnv, pFeatClass, psr, ResourceStrings.TextStr(266), ResourceStrings.TextStr(474))

            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)

            'put the work into a separate class as a workaround for the finalize problem.
            pAppRef = CType(MapSession.MxApplication, AppRef)
            ' All feature processing happens inside the runner. This method only prepares its
            ' inputs and wraps the operation around it.
            blnBreak = MapSession.GenFunRunner.ET_SelectAndIntersectRun(pFeatLayer, pFcursor, featureCount, pInvalidArea, _
                                                                  dFangAbstand, bAddressOver, pAppRef)

            ' Redraws every screen cache over the invalid area once, after the whole batch.
            pInvalidArea.Invalidate(CShort(esriScreenCache.esriAllScreenCaches))

            pEd.StopOperation(ResourceStrings.TextStr(51364))
            ' Cleared immediately after StopOperation, so an exception from the table refresh
            ' cannot abort an operation that has already been stored.
            blnOpStarted = False

            'Refresh Table
            TableRefresher.ET_RefreshTable(pFeatLayer)

        Catch ex As Exception
            MsgBox(ResourceStrings.TextStr(339) & Err.Number & ResourceStrings.TextStr(352) & Err.Description & ResourceStrings.TextStr(357) & Err.Source & ResourceStrings.TextStr(1275))
            ' Example: if the runner throws, blnOpStarted is True and AbortOperation discards its
            ' partial edits. If TableRefresher throws, the flag is False and the edits stay.
            If blnOpStarted Then pEd.AbortOperation()
        Finally
            ' Runs on every exit, including the early Exit Sub paths, and releases the COM
            ' references to the document, map and cursor explicitly rather than waiting for
            ' garbage collection.
            MapHelpers.ETReleaseObject(CObj(pMxDoc))
            MapHelpers.ETReleaseObject(CObj(pMap))
            MapHelpers.ETReleaseObject(CObj(pFcursor))

            pEd = Nothing
            pActView = Nothing
            pEnv = Nothing
            pRubberEnv = Nothing
            pEditLayers = Nothing
            pFeatLayer = Nothing
            pFeatClass = Nothing
            psr = Nothing
            pInvalidArea = Nothing
            pMouseCursor = Nothing
            pGeoDS = Nothing
        End Try

    End Sub


    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            ' Only stores the position, because OnKeyUp receives no coordinates of its own.
            m_X = X
            m_Y = Y

        Catch ex As Exception
            MsgBox(ResourceStrings.TextStr(339) & Err.Number & ResourceStrings.TextStr(352) & Err.Description & ResourceStrings.TextStr(357) & Err.Source & ResourceStrings.TextStr(4808))
        End Try
    End Sub


    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub
End Class
End Namespace
