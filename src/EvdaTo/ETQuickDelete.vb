' An ArcMap tool that deletes features of the editor's current layer inside a rectangle the user
' drags. The tool's enabled flag is recomputed by a license check each time an edit session starts
' or stops. Those editor events are wired in OnCreate. OnMouseDown needs an active edit session.
' It tracks a rubber-band envelope, projects it into the layer's spatial reference, and counts the
' features matched in a mode chosen by the mouse button. If any match, the shared GenFunRunner
' deletes them inside one edit operation, after which the display and table are refreshed. OnClick
' caches the focus map's view and subscribes to its AfterDraw event.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Display
Imports System
Imports Support


Namespace EvdaTo
<ComClass("4af4cfa2-d207-422f-afa5-c880edc0db21", "4cc9c16f-a98a-4823-89bf-5c0b4b66aac3", "90150d0e-199a-4ca1-b48f-122d5428b7aa"), ProgId("RenveTia10.ETQuickDelete")> _
Public NotInheritable Class ETQuickDelete
    Inherits BaseTool

#Region "COM GUIDs"
    Public Const ClassId As String = "4af4cfa2-d207-422f-afa5-c880edc0db21"
    Public Const InterfaceId As String = "4cc9c16f-a98a-4823-89bf-5c0b4b66aac3"
    Public Const EventsId As String = "90150d0e-199a-4ca1-b48f-122d5428b7aa"
#End Region

#Region "Class Instance Declarations"

    ''' <summary>
    ''' The editor is fetched in OnCreate. The same object is also held in m_pEditorEvents so that
    ''' its events can be handled.
    ''' </summary>
    Private m_pEditor As IEditor

    ''' <summary>
    ''' This is typed as the Editor class so that WithEvents can bind the OnStartEditing and
    ''' OnStopEditing handlers below.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' OnClick assigns the focus map here. Reassigning a WithEvents field moves the AfterDraw
    ''' handler from the old map to the new one.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map
    ''' <summary>
    ''' The flag starts as False, so the tool reports itself disabled until the first start- or
    ''' stop-editing event runs the license check.
    ''' </summary>
    Private m_bEnabled As Boolean
    ''' <summary>
    ''' Within this class, only ActiveViewAfterDraw reads or writes this value.
    ''' </summary>
    Private m_drawStatus As String
    Private m_pActiveView As IActiveView
    Private m_pDisplayTransform As IDisplayTransformation
    Private m_pScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' The last pointer position, written by OnMouseMove.
    ''' </summary>
    Private m_mouseX As Integer
    Private m_mouseY As Integer
    ''' <summary>
    ''' True only while OnMouseDown is between its edit-state check and the end of rubber-band
    ''' tracking.
    ''' </summary>
    Private m_isTracking As Boolean
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), _
     ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    <ComUnregisterFunction(), _
     ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The entry name is built the same way as in ArcGISCategoryUnregistration, so both refer
        ' to the same category entry.
        Dim sName As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(sName)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sName As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(sName)

    End Sub

#End Region
#End Region

    Public Sub New()
        MyBase.New()
        'define static variables
        MyBase.m_category = ResourceStrings.GetString(71)
        MyBase.m_caption = ResourceStrings.GetString(47142)
        MyBase.m_message = ResourceStrings.GetString(47167)
        MyBase.m_toolTip = ResourceStrings.GetString(47331)
        MyBase.m_name = ResourceStrings.GetString(47765)
        MyBase.m_helpID = 1025
        MyBase.m_helpFile = MapSession.HelpFilePath

        'get the bitmap from resources
        MyBase.m_bitmap = ImageResources.quick_delete1


        'Setting the cursor if wanted
        Try
            ' If the cursor resource cannot be loaded, the empty Catch below leaves m_cursor
            ' unset, and the tool still constructs.
            Dim myStream As System.IO.MemoryStream
            myStream = New System.IO.MemoryStream(ImageResources.Select_Rect_ET)
            m_cursor = New System.Windows.Forms.Cursor(myStream)
        Catch myException As Exception
        End Try

    End Sub

    Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then

                    MapSession.MxApplication = DirectCast(hook, IMxApplication)

                    m_pEditor = EditorAccess.GetEditor()
                    ' DirectCast throws if the editor is not the Editor class. The Catch below
                    ' then reports the error, and the tool stays disabled.
                    m_pEditorEvents = DirectCast(m_pEditor, Editor)

                    ' At creation m_bEnabled is still False, so this also disables the tool.
                    MyBase.m_enabled = Me.m_bEnabled

                Else
                    MyBase.m_enabled = False
                End If
            End If

        Catch ex As Exception
            Dim msg1 As MsgBoxResult = MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try
    End Sub

#Region "Overridden Class Methods"

    ''' <summary>
    ''' The framework reads this flag rather than the base m_enabled.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return Me.m_bEnabled
        End Get
    End Property

    ''' <summary>
    ''' When editing starts, the tool is enabled only if the license check passes. If the check
    ''' throws, the tool is disabled and the error is reported.
    ''' </summary>
    Private Sub UpdateEnabledState() Handles m_pEditorEvents.OnStartEditing
        Try
            Me.m_bEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(64))
        Catch
            Me.m_bEnabled = False
            Dim msg As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & _
                  ResourceStrings.GetString(4546))
        End Try
    End Sub

    ''' <summary>
    ''' When editing stops, the license check is repeated. If it throws, m_bEnabled keeps its
    ''' previous value and only a message is shown.
    ''' </summary>
    Private Sub RefreshEnabledState() Handles m_pEditorEvents.OnStopEditing
        Try
            Me.m_bEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(64))
        Catch
            Dim msg As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & _
                  ResourceStrings.GetString(4629))
        End Try
    End Sub

    ''' <summary>
    ''' AfterDraw fires once per draw phase. Because m_drawStatus is switched to a different value
    ''' right after the refresh, the draws that follow do not trigger another refresh.
    ''' </summary>
    Private Sub ActiveViewAfterDraw(ByVal Display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            If m_drawStatus = ResourceStrings.GetString(94) Then
                m_pActiveView.Refresh()
                m_drawStatus = ResourceStrings.GetString(101)
            End If

        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & _
           ResourceStrings.GetString(4698))
        End Try
    End Sub

    ''' <summary>
    ''' The view, its display transformation and screen display are cached when the tool is
    ''' selected. The AfterDraw subscription is also moved to the current focus map.
    ''' </summary>
    Overrides Sub OnClick()
        Dim thisApplication As IApplication = DirectCast(MapSession.MxApplication, IApplication)
        Dim thisDocument As IMxDocument = DirectCast(thisApplication.Document, IMxDocument)
        m_pActiveView = DirectCast(thisDocument.FocusMap, IActiveView)
        m_pDisplayTransform = m_pActiveView.ScreenDisplay.DisplayTransformation
        Me.m_pActiveViewEvents = DirectCast(thisDocument.FocusMap, Map)
        m_pScreenDisplay = m_pActiveView.ScreenDisplay
    End Sub

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim i As Integer
        Dim ArcMapVar As IMxDocument = Nothing
        Dim mapvar As IMap = Nothing
        Dim ViewVar As IActiveView
        Dim EditLayers As IEditLayers
        Dim editor1 As IEditor
        Dim searchEnvelope As IEnvelope
        Dim sourceFC As IFeatureClass
        Dim selGeoFeat As IFeatureCursor = Nothing
        Dim theFeatureLayer As IFeatureLayer
        Dim theGeodataset As IGeoDataset
        Dim FCSpatialReference As ISpatialReference
        Dim invalidArea As IInvalidArea
        Dim featureCount As Integer
        Dim displayRB As IRubberBand
        Dim isEditing As Boolean
        Dim ArcApp As IApplication
        Dim Area As IArea
        Dim workingmode As String
        Dim ThisApp As ESRI.ArcGIS.Framework.AppRef
        Dim ast As String()
        Dim myRes As Boolean
        Dim obj As Object
        Dim pMouseCursor As IMouseCursor
        Dim operationOpen As Boolean

        Try

            ' The runner is created on first use and kept in MapSession, so later clicks and other
            ' tools reuse it.
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass

            editor1 = EditorAccess.GetEditor()
            m_isTracking = True
            ' Without an active edit session, nothing is tracked or deleted, and the tracking flag
            ' is cleared again.
            isEditing = MapHelpers.CheckEditState(editor1)
            If Not isEditing Then
                m_isTracking = False
                Exit Sub
            End If

            'get the current map
            ArcApp = DirectCast(MapSession.MxApplication, IApplication)
            ArcMapVar = DirectCast(ArcApp.Document, IMxDocument)
            mapvar = ArcMapVar.FocusMap
            ViewVar = DirectCast(mapvar, IActiveView)
            EditLayers = DirectCast(editor1, IEditLayers)

            displayRB = New RubberEnvelopeClass()
            ' TrackNew lets the user drag a rectangle on the active view's display. A Nothing
            ' result ends the click without any change.
            searchEnvelope = DirectCast(displayRB.TrackNew(ArcMapVar.ActiveView.ScreenDisplay, Nothing), IEnvelope)

            m_isTracking = False
            If searchEnvelope Is Nothing Then
                Exit Sub
            End If

            'get the current layer in editor 
            theFeatureLayer = EditLayers.CurrentLayer
            sourceFC = theFeatureLayer.FeatureClass
            theGeodataset = DirectCast(sourceFC, IGeoDataset)
            FCSpatialReference = theGeodataset.SpatialReference
            ' The envelope is given the map's spatial reference before Project, so it is converted
            ' from map coordinates into the layer's. For example, with a map in one coordinate
            ' system and a layer in another, the search then uses the layer's units.
            searchEnvelope.SpatialReference = mapvar.SpatialReference
            searchEnvelope.Project(FCSpatialReference)

            ' Button 1 is the left mouse button. Any other button selects the second mode string,
            ' which is used for both counting and the cursor.
            If Button = 1 Then
                workingmode = ResourceStrings.GetString(266)
            Else
                workingmode = ResourceStrings.GetString(26519)
            End If

            featureCount = GeoHelper.CountFeatures(searchEnvelope, sourceFC, FCSpatialReference, workingmode)

            'checking if value is given back
            If featureCount = 0 Then Exit Sub
            Area = DirectCast(searchEnvelope, IArea)

            'Invalid area for output
            invalidArea = New InvalidAreaClass
            ' The invalid area uses the editor's display and is passed to the delete call, which
            ' collects the regions that must be redrawn.
            invalidArea.Display = editor1.Display

            'open edit
            editor1.StartOperation()
            ' The flag is set right after StartOperation, so the Catch aborts an operation only
            ' when one is actually open.
            operationOpen = True

            'gettin the oid of the features in search envelope
            selGeoFeat = GeoHelper.GetFeatureCursor(searchEnvelope, sourceFC, FCSpatialReference, workingmode, ResourceStrings.GetString(474))

            'set default cursor
            pMouseCursor = New MouseCursor

            pMouseCursor.SetCursor(2)

            'Check for kind of datasource
            If GeoHelper.GetDataSourceType(sourceFC) = ResourceStrings.GetString(19909) Then
                myRes = MapSession.GenFunRunner.ET_QuickDelete(selGeoFeat, featureCount, invalidArea, _
                                        ResourceStrings.GetString(19909), CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.AppRef))
            Else
                myRes = MapSession.GenFunRunner.ET_QuickDelete(selGeoFeat, featureCount, invalidArea, _
                    ResourceStrings.GetString(47131), CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.AppRef))
            End If

            ' All screen caches are invalidated so that the deleted features disappear from every
            ' cached layer.
            invalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)

            ' The edit operation is named with the same resource string as the tool's caption.
            editor1.StopOperation(ResourceStrings.GetString(47142))
            operationOpen = False

            ' Any open attribute table for the layer is refreshed after the operation closes.
            TableRefresher.ET_RefreshTable(theFeatureLayer)

        Catch ex As Exception
            ' An exception after StartOperation rolls back the whole operation, so no partial
            ' deletes are left behind.
            If operationOpen Then editor1.AbortOperation()
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & _
                      ResourceStrings.GetString(1275))
        Finally
            ' These three variables were initialised to Nothing, so the Finally block can pass
            ' them to ETReleaseObject even when the method exits before assigning them.
            obj = ArcMapVar
            MapHelpers.ETReleaseObject(obj)
            obj = mapvar
            MapHelpers.ETReleaseObject(obj)
            obj = selGeoFeat
            MapHelpers.ETReleaseObject(obj)
            editor1 = Nothing
            ViewVar = Nothing
            searchEnvelope = Nothing
            displayRB = Nothing
            EditLayers = Nothing
            theFeatureLayer = Nothing
            sourceFC = Nothing
            FCSpatialReference = Nothing
            invalidArea = Nothing
            pMouseCursor = Nothing
            theGeodataset = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Only the pointer position is recorded. No drawing or tracking happens on move.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try

            m_mouseX = X
            m_mouseY = Y

        Catch ex As Exception
            Dim msg As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & _
                      ResourceStrings.GetString(4808))
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

#End Region
End Class
End Namespace
