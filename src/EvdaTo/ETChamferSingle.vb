' An ArcMap editing tool that chamfers one feature of the current edit layer at the point the user
' clicks, using a chamfer distance kept in shared settings. OnCreate binds the tool to the editor
' and its start and stop events, which keep m_bEnabled current through authorization checks.
' OnClick caches the focus map's view and display transformation, which OnKeyUp needs. OnMouseMove
' records the pointer so that pressing S can prompt for a new distance there. OnMouseDown finds
' exactly one feature under the click and passes it to the shared GenFunRunner inside one edit
' operation.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Display
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports Support
Imports GenFunRuntime

Namespace EvdaTo
<ComClass(ETChamferSingle.ClassId, ETChamferSingle.InterfaceId, ETChamferSingle.EventsId), _
 ProgId("RenveTia10.ETChamferSingle")> _
Public NotInheritable Class ETChamferSingle
    Inherits BaseTool

#Region "类 GUID"
    ''' <summary>
    ''' The three GUIDs feed the ComClass attribute and fix the tool's COM identity, so changing any
    ''' of them makes it a different COM class to anything already registered.
    ''' </summary>
    Public Const ClassId As String = "80814c66-b2dd-4dcb-891f-bcf81f82ab7a"
    Public Const InterfaceId As String = "17cb64bd-a5b3-41e6-8706-d437ddd943c9"
    Public Const EventsId As String = "5d0e5dcd-e9c6-42d4-9937-7fb0ccef5b1a"

#End Region

#Region "COM 注册函数"
    ''' <summary>
    ''' COM registration calls this when the assembly is registered and adds the class GUID under an
    ''' ArcGIS command category key.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registration
        ArcGISCategoryRegistration(registerType)

    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registration
        ArcGISCategoryUnregistration(registerType)

    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The key is a resource format string filled with the class GUID, and unregistration
        ' builds it the same way, so both always touch the same key.
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(regKey)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub
#End Region
    Private m_Editor As IEditor
    ''' <summary>
    ''' Assigning the editor to this WithEvents field is what connects the OnStartEditing and
    ''' OnStopEditing handlers below.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' Set in OnClick to the focus map so that Active_draw receives that map's AfterDraw events.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map
    Private m_bEnabled As Boolean
    Private m_sFlag As String
    Private m_pActiveView As IActiveView
    Private m_pScreenDisplay As IScreenDisplay
    Private m_pDisp As IDisplayTransformation

    ''' <summary>
    ''' Screen coordinates from the last mouse move, read by OnKeyUp because key events carry no
    ''' pointer position.
    ''' </summary>
    Private m_x As Integer
    Private m_y As Integer

    Private m_bHoldChamfer As Boolean
#Region "类级别变量"
    Sub New()
        MyBase.New()

        m_category = ResourceStrings.GetString(71)
        m_caption = ResourceStrings.GetString(57559)
        m_message = ResourceStrings.GetString(57594)
        m_toolTip = ResourceStrings.GetString(57631)
        m_name = ResourceStrings.GetString(57787)

        m_helpID = 1080
        m_helpFile = MapSession.HelpFilePath
        m_bitmap = ImageResources.chamfer_single


        ' If the cursor image cannot be loaded, the error is swallowed and the tool keeps the
        ' default cursor.
        Try

            Dim m As New MemoryStream(ImageResources.sel_new1)
            m_cursor = New System.Windows.Forms.Cursor(m)

        Catch ex As Exception

        End Try



    End Sub
#End Region

    Public Overrides Sub OnCreate(ByVal hook As Object)

#Region "OnCreate"
        Try
            If Not hook Is Nothing Then
                If (TypeOf hook Is IMxApplication) Then
                    MapSession.MxApplication = hook
                    m_Editor = EditorAccess.GetEditor()
                    m_pEditorEvents = m_Editor
                    ' Authorization is checked here only if editing is already under way, and
                    ' otherwise m_bEnabled stays False until OnStartEditing runs.
                    If m_Editor.EditState = esriEditState.esriStateEditing Then
                        m_bEnabled = GeoHelper.IsAuthorized(ResourceStrings.GetString(3078))

                    End If
                    Me.m_enabled = m_bEnabled
                Else
                    Me.m_enabled = False

                End If
            End If
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(71))

        End Try
#End Region


    End Sub


    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
#Region "Enabled"
            ' Returns m_bEnabled rather than the base m_enabled field, so the editor event
            ' handlers decide whether the tool is available.
            Enabled = m_bEnabled
#End Region

        End Get
    End Property

    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Try
            ' Uses a different resource key than OnCreate, and any failure disables the tool
            ' before showing the error.
            m_bEnabled = GeoHelper.IsAuthorized(ResourceStrings.GetString(4537))

        Catch ex As Exception
            m_bEnabled = False

            MsgBox(ResourceStrings.GetString(339) _
                & Err.Number & ResourceStrings.GetString(352) & Err.Description _
                & ResourceStrings.GetString(357) & Err.Source _
                & ResourceStrings.GetString(4546), vbOKOnly)

        End Try
    End Sub


    ''' <summary>
    ''' Re-runs the authorization check when editing stops, and if it throws, m_bEnabled keeps its
    ''' previous value, unlike OnStartEditing.
    ''' </summary>
    Private Sub ETRefresh() Handles m_pEditorEvents.OnStopEditing
#Region "ETRefresh"
        Try
            m_bEnabled = GeoHelper.IsAuthorized(ResourceStrings.GetString(4537))

        Catch ex As Exception

            MsgBox(ResourceStrings.GetString(339) _
                & Err.Number & ResourceStrings.GetString(352) & Err.Description _
                & ResourceStrings.GetString(357) & Err.Source _
                & ResourceStrings.GetString(4629), vbOKOnly)


        End Try
#End Region
    End Sub


    Private Sub Active_draw(ByVal display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
#Region "Active_draw"
        Try
            ' Refreshes the view once when the flag holds one resource value, then switches it to
            ' another so that the refresh's own AfterDraw does not trigger another refresh.
            If m_sFlag = ResourceStrings.GetString(94) Then
                m_pActiveView.Refresh()
                m_sFlag = ResourceStrings.GetString(101)
            End If
        Catch ex As Exception

            MsgBox(ResourceStrings.GetString(339) _
                & Err.Number & ResourceStrings.GetString(352) & Err.Description _
                & ResourceStrings.GetString(357) & Err.Source _
                & ResourceStrings.GetString(4698), vbOKOnly)

        End Try
#End Region
    End Sub

    Public Overrides Sub OnClick()
#Region "OnClick"
        Dim pApplication As IApplication = MapSession.MxApplication
        Dim pMxDoc As IMxDocument
        pMxDoc = pApplication.Document
        ' The view and transformation cached here are what OnKeyUp uses, so pressing a key before
        ' the tool is clicked fails on m_pDisp and ends in the error message.
        m_pActiveView = pMxDoc.FocusMap
        m_pDisp = m_pActiveView.ScreenDisplay.DisplayTransformation

        'Set the active view for the sketch
        m_pActiveViewEvents = pMxDoc.FocusMap
        m_pScreenDisplay = m_pActiveView.ScreenDisplay
#End Region

    End Sub

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
#Region "OnKeyUp"


        Dim Slqx As New NumericInputForm
        Try

            Dim pPt As IPoint
            Dim pEnv As IEnvelope
            ' Converts the last recorded pointer position to map coordinates and builds a
            ' point-sized envelope that is handed to the input form along with the prompt.
            pPt = m_pDisp.ToMapPoint(m_x, m_y)

            pEnv = pPt.Envelope
            pEnv.Expand(1.1, 1.1, True)

            Dim dSearchTolerance As Double

            ' Only the S key does anything, and any other key just creates and disposes the form.
            If keyCode = Keys.S Then
                dSearchTolerance = SettingsAccessor.Settings.Chamfer

                dSearchTolerance = Slqx.getModalResult(ResourceStrings.GetString(57098), dSearchTolerance, ResourceStrings.GetString(6825), False, pEnv)
                ' Only a positive entry replaces the stored distance: entering 2.5 saves 2.5,
                ' while 0 or a negative value leaves the previous setting in place.
                If dSearchTolerance > 0 Then
                    SettingsAccessor.Settings.Chamfer = dSearchTolerance
                    SettingsAccessor.Settings.Save()
                End If
            End If

        Catch ex As Exception
            MsgBox(Err.Description & ResourceStrings.GetString(106), vbOKOnly)

        Finally
            Slqx.Dispose()
        End Try
#End Region

    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
#Region "OnKeyDown"

#End Region

    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
#Region "OnMouseDown"
        Dim m_bChamfered As Boolean
        Dim dRadius As Double '切角距离
        Dim SelectCount As Integer
        Dim m_Application As IApplication
        Dim m_pDoc As IMxDocument = Nothing
        Dim m_pMap As IMap = Nothing
        Dim pFeatClass As IFeatureClass = Nothing
        Dim pFeatCursor As IFeatureCursor = Nothing
        Dim pEditor As IEditor
        Dim pActiveView As IActiveView
        Dim pEditLayers As IEditLayers
        Dim pRubberBand As IRubberBand
        Dim pInvalidArea As IInvalidArea
        Dim pEnv As IEnvelope
        Dim pGeoDS As IGeoDataset
        Dim pCurrentLayer As IFeatureLayer
        Dim pFeatSpatialRef As ISpatialReference
        Dim pCursor As IMouseCursor
        Dim bOperationOpen As Boolean = False
        Try

            ' The runner is created on first use and kept on MapSession, so later clicks reuse the
            ' same instance.
            If (Not MapSession.GenFunRunner Is Nothing) Then
            Else
                MapSession.GenFunRunner = New TGTEGenFunRunClass
            End If
            pEditor = EditorAccess.GetEditor()
            m_bHoldChamfer = True
            m_Application = MapSession.MxApplication
            m_pDoc = m_Application.Document
            m_pMap = m_pDoc.FocusMap
            Dim pSpatialRef As ISpatialReference

            pSpatialRef = m_pMap.SpatialReference

            pActiveView = m_pMap

            pEditLayers = m_Editor

            Dim pPoint As IPoint

            dRadius = SettingsAccessor.Settings.Chamfer

            ' A stored distance of zero or less stops the click with a message before any query or
            ' edit.
            If dRadius <= 0 Then
                MsgBox(ResourceStrings.GetString(57131), MsgBoxStyle.OkOnly, ResourceStrings.GetString(71))
                Exit Sub
            End If

            pPoint = pActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)

            pEnv = pPoint.Envelope
            ' With asRatio False the expansion is additive, so with a search tolerance of 3 the
            ' point's empty envelope becomes a 6 by 6 box centred on the click.
            pEnv.Expand(m_pDoc.SearchTolerance, m_pDoc.SearchTolerance, False)


            pEditLayers = m_Editor
            pCurrentLayer = pEditLayers.CurrentLayer
            pFeatClass = pCurrentLayer.FeatureClass

            pGeoDS = pFeatClass
            pFeatSpatialRef = pGeoDS.SpatialReference

            'Project the shape into the feature dataset spatial reference
            pEnv.SpatialReference = pSpatialRef
            ' The map's spatial reference is set first so that Project knows the source system,
            ' and the query then runs in the feature class's own coordinates.
            pEnv.Project(pFeatSpatialRef)


            ' Exactly one feature must lie in the box, so an empty click or two overlapping
            ' features produce a beep and no edit.
            SelectCount = GeoHelper.CountFeatures(pEnv, pFeatClass, pFeatSpatialRef, ResourceStrings.GetString(266))


            If SelectCount <> 1 Then
                Beep()
                Exit Sub
            End If

            'Project the shape into the feature dataset spatial reference
            pPoint.SpatialReference = pSpatialRef
            ' The clicked point is projected the same way because the runner compares it with
            ' feature geometry.
            pPoint.Project(pFeatSpatialRef)


            pInvalidArea = New InvalidArea
            pInvalidArea.Display = m_Editor.Display

            Dim bAddressOver As Boolean

            bAddressOver = SettingsAccessor.Settings.AddressOver
            Dim SelectFeature As IFeature
            ' The same cursor is used for the first feature and then passed to the runner.
            pFeatCursor = GeoHelper.GetFeatureCursor(pEnv, pFeatClass, pFeatSpatialRef, ResourceStrings.GetString(266), ResourceStrings.GetString(287))
            SelectFeature = pFeatCursor.NextFeature

            ' Guards against the cursor returning nothing even though the count was one.
            If SelectFeature Is Nothing Then
                Beep()
                Exit Sub
            End If

            'Set the drag cursor

            pCursor = New MouseCursor
            pCursor.SetCursor(2)

            m_Editor.StartOperation()
            ' The flag lets the Catch block abort only an operation that has actually been
            ' started.
            bOperationOpen = True

            ' The operation is stopped whether or not the runner reports a chamfer, and the areas
            ' it collected are redrawn first.
            m_bChamfered = MapSession.GenFunRunner.ET_ChamferSingleRun(pFeatCursor, pFeatClass, SelectFeature, pPoint, pInvalidArea, dRadius, False, m_Application)
            pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)
            m_Editor.StopOperation(ResourceStrings.GetString(57538))
            bOperationOpen = False

            ' Refreshes the layer's table so that attribute views show the edited feature.
            TableRefresher.ET_RefreshTable(pCurrentLayer)

        Catch ex As Exception
            If bOperationOpen Then
                m_Editor.AbortOperation()
            End If
            MsgBox(ResourceStrings.GetString(339) _
                & Err.Number & ResourceStrings.GetString(352) & Err.Description _
                & ResourceStrings.GetString(357) & Err.Source _
                & ResourceStrings.GetString(4765), vbOKOnly)

        Finally
            ' Finally also runs after the early Exit Sub paths, so the document, map and cursor
            ' COM references are released on every path.
            MapHelpers.ETReleaseObject(m_pDoc)
            MapHelpers.ETReleaseObject(m_pMap)
            MapHelpers.ETReleaseObject(pFeatCursor)
            pEditor = Nothing
            pActiveView = Nothing
            pEnv = Nothing
            pRubberBand = Nothing
            pEditLayers = Nothing
            pCurrentLayer = Nothing
            pFeatClass = Nothing
            pFeatSpatialRef = Nothing
            pInvalidArea = Nothing
            pCursor = Nothing
            pGeoDS = Nothing

        End Try
#End Region

    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
#Region "OnMouseMove"
        Try
            ' Only records the position, and all chamfer work happens on mouse down.
            m_x = X
            m_y = Y

        Catch ex As Exception

            MsgBox(ResourceStrings.GetString(339) _
                & Err.Number & ResourceStrings.GetString(352) & Err.Description _
                & ResourceStrings.GetString(357) & Err.Source _
                & ResourceStrings.GetString(4808), vbOKOnly)

        End Try
#End Region

    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub
End Class
End Namespace
