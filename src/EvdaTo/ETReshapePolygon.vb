' An ArcMap editing tool that lets the user sketch a polygon and uses it to reshape a polygon
' feature of the editor's current layer. Each mouse move snaps the cursor through the editor's
' snap environment and draws the snap agent there. Each mouse down adds that snapped point to a
' polygon feedback, which is created on the first click. A double click stops the feedback and
' projects the polygon into the layer's spatial reference. After confirming that exactly one
' feature lies at the polygon's first point, the double click passes the polygon and a saved
' priority to the shared GenFunRuntime runner inside an edit operation. Pressing A edits that
' priority. OnClick must run before the mouse handlers because it sets the view, transformation
' and screen fields they use.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Display

Namespace EvdaTo
''' <summary>
''' The GUID constants and the ProgId identify this tool to COM and ArcMap.
''' </summary>
<ComClass(ETReshapePolygon.ClassId, ETReshapePolygon.InterfaceId, ETReshapePolygon.EventsId), _
 ProgId("RenveTia10.ETReshapePolygon")> _
Public NotInheritable Class ETReshapePolygon : Inherits BaseTool
    
#Region "COM Registration Function(s)"
  <ComRegisterFunction(), ComVisible(False)> _
  Shared Sub RegisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryRegistration(registerType)

    'Add any COM registration code after the ArcGISCategoryRegistration() call
  End Sub

  <ComUnregisterFunction(), ComVisible(False)> _
  Shared Sub UnregisterFunction(ByVal registerType As Type)
    ' Required for ArcGIS Component Category Registrar support
    ArcGISCategoryUnregistration(registerType)

    'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
  End Sub

#Region "ArcGIS Component Category Registrar generated code"
  ''' <summary>
  ''' The registration key is the resource format string filled with the type's GUID, and the same
  ''' key is used for unregistration.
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
#End Region

    Public Const ClassId As String = "b64d1f21-9d5b-4418-ac3a-7357266004c3"
    Public Const InterfaceId As String = "16d9f273-3f1c-4bec-88af-b31baadbf92c"
    Public Const EventsId As String = "2a1f71f2-c298-421f-8357-021095774de2"

    ''' <summary>
    ''' m_pEditorEvents holds the same editor object cast to the Editor class, so the WithEvents
    ''' handlers below receive its OnStartEditing and OnCurrentLayerChanged events.
    ''' </summary>
    Private m_pEditor As IEditor
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' OnClick sets this field to the focus map, and from then on the map's AfterDraw event runs
    ''' RefreshEverything.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map

    Private m_bEnabled As Boolean
  
    Private m_sName As String
    Private m_pActiveView As IActiveView
    Private m_pDT As IDisplayTransformation
    Private m_pScreen As IScreenDisplay
    ''' <summary>
    ''' These hold the last mouse position in screen pixels, and OnKeyUp uses it to place its
    ''' dialog.
    ''' </summary>
    Private m_iX As Integer
    Private m_iY As Integer
    Private m_bMouseDown As Boolean
    ''' <summary>
    ''' The feedback stays Nothing between sketches. OnMouseDown creates it on the first click, and
    ''' the Finally block in ReshapePolygon clears it.
    ''' </summary>
    Private m_pFeedback As INewPolygonFeedback
    Private m_pStoredPoint As IPoint
    Private m_pStatusBar As IStatusBar
    Private m_pEnvelope As IEnvelope
    Private m_lCounter As Long
    Private m_pSnapEnv As ISnapEnvironment
    ''' <summary>
    ''' m_pCurrentPoint is the latest snapped map point. m_bStored records whether the agent has
    ''' been drawn there, so the next move knows to erase it first.
    ''' </summary>
    Private m_pCurrentPoint As IPoint
    Private m_bStored As Boolean

    Public Sub New()
        MyBase.New()

        m_category = Support.ResourceStrings.GetString(71)
        m_caption = Support.ResourceStrings.GetString(48942)
        m_message = Support.ResourceStrings.GetString(48942)
        m_toolTip = Support.ResourceStrings.GetString(49318)
        m_name = Support.ResourceStrings.GetString(49960)
        m_helpID = 1017
        m_helpFile = Support.MapSession.HelpFilePath
        m_bitmap = Support.ImageResources.polygon_reshape1

        Try

            ' The cursor is built from embedded image bytes. If this fails, the tool keeps the
            ' default cursor and no error is shown.
            Dim ms As New System.IO.MemoryStream(Support.ImageResources.CROSS02)
            m_cursor = New System.Windows.Forms.Cursor(ms)
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            If Not (hook Is Nothing) Then

                If TypeOf hook Is IMxApplication Then

                    Support.MapSession.MxApplication = DirectCast(hook, IMxApplication)

                    m_pEditor = Support.EditorAccess.GetEditor()

                    m_pEditorEvents = DirectCast(m_pEditor, Editor)

                    ' If an edit session is already running when the tool is created, the flag is
                    ' read now, because OnStartEditing will not fire for that session.
                    If m_pEditor.EditState = esriEditState.esriStateEditing Then
                        m_bEnabled = Support.GeoHelper.ReadEnabledFlag(Support.ResourceStrings.GetString(2053), False, False)
                    End If
                    ' Starting with an empty point gives Refresh and InvertAgent an object before
                    ' the first mouse move. The editor itself supplies the snap environment.
                    m_pCurrentPoint = New PointClass
                    m_pSnapEnv = m_pEditor

                Else
                    ' A non-ArcMap hook leaves m_bEnabled at its default of False, and m_bEnabled
                    ' is what Enabled reports.
                    Me.m_enabled = False
                End If
            End If


        Catch ex As Exception
            Dim lAnswer As MsgBoxResult
            lAnswer = MsgBox(Err.Description, MsgBoxStyle.OkOnly, Support.ResourceStrings.GetString(71))
        End Try

    End Sub

    ''' <summary>
    ''' Returning True always lets the user switch to another tool, and an unfinished feedback stays
    ''' in m_pFeedback.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Returning True reports the right click as handled, so ArcMap does not show its own context
    ''' menu while this tool is active.
    ''' </summary>
    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean

        Return True

    End Function

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get

            Enabled = m_bEnabled

        End Get
    End Property

    ''' <summary>
    ''' The flag is read again each time editing starts, and if that read fails the tool is
    ''' disabled.
    ''' </summary>
    Private Sub SaveEnabled() Handles m_pEditorEvents.OnStartEditing
        Try

            m_bEnabled = Support.GeoHelper.ReadEnabledFlag(Support.ResourceStrings.GetString(2053), False, False)

        Catch ex As Exception
            m_bEnabled = False
            Dim lAnswer As MsgBoxResult
            lAnswer = MsgBox(Support.ResourceStrings.GetString(339) & Err.Number & Support.ResourceStrings.GetString(352) & Err.Description & Support.ResourceStrings.GetString(357) & Err.Source & Support.ResourceStrings.GetString(4546))
        End Try

    End Sub


    ''' <summary>
    ''' If the flag cannot be read after a layer change, the previous enabled value stays in place.
    ''' </summary>
    Private Sub GetEnabled() Handles m_pEditorEvents.OnCurrentLayerChanged
        Try

            m_bEnabled = Support.GeoHelper.ReadEnabledFlag(Support.ResourceStrings.GetString(2053), False, False)

        Catch ex As Exception
            Dim lAnswer As MsgBoxResult
            lAnswer = MsgBox(Support.ResourceStrings.GetString(339) & Err.Number & Support.ResourceStrings.GetString(352) & Err.Description & Support.ResourceStrings.GetString(357) & Err.Source & Support.ResourceStrings.GetString(4629))
        End Try

    End Sub


#Region "Editing Tools"

    ''' <summary>
    ''' When m_sName holds resource 94, the view is refreshed once and m_sName changes to resource
    ''' 101. That refresh causes another draw, and the changed name stops AfterDraw from refreshing
    ''' in a loop.
    ''' </summary>
    Private Sub RefreshEverything(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Dim sError() As String
        Try
            If m_sName = Support.ResourceStrings.GetString(94) Then
                m_pActiveView.Refresh()
                m_sName = Support.ResourceStrings.GetString(101)
            End If

        Catch ex As Exception
            ReDim sError(6)
            sError(0) = Support.ResourceStrings.GetString(339)
            sError(1) = Err.Number
            sError(2) = Support.ResourceStrings.GetString(352)
            sError(3) = Err.Description
            sError(4) = Support.ResourceStrings.GetString(357)
            sError(5) = Err.Source
            sError(6) = Support.ResourceStrings.GetString(4698)
            MsgBox(String.Concat(sError))
        End Try
    End Sub

    ''' <summary>
    ''' This caches the view, transformation, screen and status bar that the mouse and key handlers
    ''' rely on, and any error here is swallowed.
    ''' </summary>
    Public Overrides Sub OnClick()

        Dim pDoc As IMxDocument = Nothing

        Dim pApplication As IApplication = Support.MapSession.MxApplication
        pDoc = pApplication.Document
        Try

            m_pActiveView = pDoc.FocusMap
            m_pDT = m_pActiveView.ScreenDisplay.DisplayTransformation
            m_pActiveViewEvents = pDoc.FocusMap
            m_pScreen = m_pActiveView.ScreenDisplay
            m_pStatusBar = pApplication.StatusBar
            ' Clearing m_bStored stops the first move after selection from inverting the agent at
            ' a stale point.
            m_lCounter = 0
            m_bStored = False
            Exit Try

        Catch
        Finally
            Call Support.MapHelpers.ETReleaseObject(pDoc)
        End Try

    End Sub

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim sPriority As String

        Dim pForms As New Support.ChoiceWithOptionsDialog
        Dim sReturn As String
        Dim iPriority As Short
        Dim pEnvelope As IEnvelope

        Try
            Dim pPoint As IPoint
            ' The dialog's anchor is the last mouse position converted to map units. Expand with
            ' asRatio True scales that envelope about its centre by a factor of 1.1.
            pPoint = m_pDT.ToMapPoint(m_iX, m_iY)
            pEnvelope = pPoint.Envelope
            pEnvelope.Expand(1.1, 1.1, True)

            ' Only the A key does anything. The priority is shown in display form and converted
            ' back, an empty reply keeps the old value, and the settings are saved in either case.
            If keyCode = System.Windows.Forms.Keys.A Then
                iPriority = Support.SettingsAccessor.Settings.Reshape_Priority
                sPriority = Support.MapHelpers.ToDisplayNumber(CStr(iPriority))
                sReturn = pForms.getModalResult(Support.ResourceStrings.GetString(48942), Support.ResourceStrings.GetString(2081), sPriority, pEnvelope, Support.ResourceStrings.GetString(48973))
                If Len(sReturn) > 0 Then
                    ' CShort raises an error for text that is not a number between -32768 and
                    ' 32767. Control then goes to the Catch, and the stored priority stays
                    ' unchanged.
                    iPriority = CShort(Support.MapHelpers.FromDisplayNumber(sReturn))
                    Support.SettingsAccessor.Settings.Reshape_Priority = iPriority
                End If
                Support.SettingsAccessor.Settings.Save()

                Exit Sub
            End If

        Catch
            Dim lAnswer As MsgBoxResult
            lAnswer = MsgBox(Err.Description & Support.ResourceStrings.GetString(106))
            Exit Sub
        End Try

        Exit Sub

    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    ''' <summary>
    ''' The click's own coordinates and button are ignored, and the vertex added is m_pCurrentPoint,
    ''' the last snapped position from OnMouseMove. For example, three clicks start the feedback and
    ''' then add two vertices, which leaves m_lCounter at 3.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim sError() As String
        Dim pMap As IMap = Nothing
        Dim pPoint As IPoint = Nothing


        Dim pDoc As IMxDocument = Nothing

        Try
            'set polygon feedback
            pPoint = m_pCurrentPoint
            pPoint = m_pCurrentPoint

            If m_pFeedback Is Nothing Then
                m_pFeedback = New NewPolygonFeedbackClass
                m_pFeedback.Display = m_pScreen
                m_pFeedback.Start(pPoint)
                m_lCounter = 1
            Else
                m_pFeedback.AddPoint(pPoint)
                m_lCounter = m_lCounter + 1
            End If
            Exit Try
        Catch ex As Exception
            ReDim sError(6)
            sError(0) = Support.ResourceStrings.GetString(339)
            sError(1) = Err.Number
            sError(2) = Support.ResourceStrings.GetString(352)
            sError(3) = Err.Description
            sError(4) = Support.ResourceStrings.GetString(357)
            sError(5) = Err.Source
            sError(6) = Support.ResourceStrings.GetString(1275)
            MsgBox(String.Concat(sError))
            Exit Sub

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' The pixel position is recorded for OnKeyUp. InvertAgent draws by inverting pixels, so
    ''' drawing again at the old point erases the previous agent before the new one is drawn.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pPoint As ESRI.ArcGIS.Geometry.IPoint
        Try

            m_iX = X
            m_iY = Y

            If m_bStored Then
                m_pEditor.InvertAgent(m_pCurrentPoint, 0)
            End If

            m_bStored = True
            m_pCurrentPoint = m_pDT.ToMapPoint(X, Y)


            ' SnapPoint moves the point onto any snapping target before it is drawn or used as a
            ' vertex.
            m_pSnapEnv.SnapPoint(m_pCurrentPoint)
            m_pEditor.InvertAgent(m_pCurrentPoint, 0)

            ' The rubber band follows the snapped position, not the raw cursor position.
            If Not m_pFeedback Is Nothing Then
                pPoint = m_pCurrentPoint
                m_pFeedback.MoveTo(pPoint)
            End If

        Catch ex As Exception
            Dim sError() As String

            sError = New String() {Support.ResourceStrings.GetString(339), Err.Number, Support.ResourceStrings.GetString(352), Err.Description, Support.ResourceStrings.GetString(357), Err.Source, Support.ResourceStrings.GetString(443)}
            MsgBox(String.Concat(sError))

        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        
    End Sub

    ''' <summary>
    ''' After a repaint, this draws the agent and any feedback into the given device context, then
    ''' refreshes the cached view and screen.
    ''' </summary>
    Public Overrides Sub Refresh(ByVal hDC As Integer)
        Dim pDoc As IMxDocument = Nothing
        Dim pApplication As IApplication = Support.MapSession.MxApplication
        pDoc = pApplication.Document
        Try
            m_pEditor.InvertAgent(m_pCurrentPoint, hDC)

            If Not m_pFeedback Is Nothing Then
                m_pFeedback.Refresh(hDC)
            End If

            m_pActiveView = pDoc.FocusMap
            m_pScreen = m_pActiveView.ScreenDisplay

        Catch ex As Exception
    
        Finally
            Support.MapHelpers.ETReleaseObject(pDoc)
        End Try

    End Sub

    ''' <summary>
    ''' A double click ends the sketch and applies it.
    ''' </summary>
    Public Overrides Sub OnDblClick()
        ReshapePolygon()
    End Sub


    Private Sub ReshapePolygon()
        Dim bCompleted As Boolean
        Dim bReturn As Boolean
        Dim iReturn As Integer
        Dim iPriority As Short

        Dim sError() As String

        Dim pEditLayers As IEditLayers
        Dim pFeatureClass As IFeatureClass
        Dim pFeatureLayer As IFeatureLayer
        Dim pGeoDataset As IGeoDataset
        Dim pSpat As ISpatialReference
        Dim pPoint As IPoint
        Dim pAppRef As AppRef

        Dim pInvalidArea As ESRI.ArcGIS.Geodatabase.IInvalidArea

        Dim pDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pEditPolygon As IPolygon
        Dim pOpenEditor As IEditor = Nothing
        Dim filename As String = Support.ResourceStrings.GetString(571)

        Try
            ' The runner is created on first use and kept in MapSession for later calls.
            If Support.MapSession.GenFunRunner Is Nothing Then
                Support.MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If
            Dim pEditor As IEditor
            pEditor = Support.EditorAccess.GetEditor()

            bCompleted = Support.MapHelpers.CheckEditObject(pEditor)

            iPriority = Support.SettingsAccessor.Settings.Reshape_Priority

            Dim pApplication As IApplication = Support.MapSession.MxApplication
            pDoc = pApplication.Document
            pMap = pDoc.FocusMap

            ' The editor's current layer is the target, and its dataset interface supplies the
            ' spatial reference used for projection and lookup.
            pEditLayers = pEditor
            pFeatureLayer = pEditLayers.CurrentLayer

            pFeatureClass = pFeatureLayer.FeatureClass
            pGeoDataset = pFeatureLayer
            pSpat = pGeoDataset.SpatialReference

            If m_pFeedback Is Nothing Then Exit Sub

            ' Stop ends the rubber band and returns the sketched polygon.
            pEditPolygon = m_pFeedback.Stop()


            If Not pEditPolygon Is Nothing Then
                ' The invalid area is filled before projection so that it still covers the sketch
                ' in map coordinates when the screen is redrawn afterwards.
                pInvalidArea = New InvalidAreaClass
                pInvalidArea.Add(pEditPolygon)

                ' The sketch is tagged with the map's spatial reference and then projected into
                ' the layer's, so it matches the feature class.
                pEditPolygon.SpatialReference = pMap.SpatialReference
                pEditPolygon.Project(pSpat)

                pPoint = pEditPolygon.FromPoint

                ' Exactly one feature must be found at the first vertex. A count of 2 shows one
                ' message and a count of 0 shows another, and in both cases the sketch is
                ' discarded with no edit.
                iReturn = Support.GeoHelper.CountFeatures(pPoint, pFeatureClass, pSpat, Support.ResourceStrings.GetString(266))
                If iReturn > 1 Then
                    MsgBox(Support.ResourceStrings.GetString(48990))
                    Exit Sub
                End If

                If iReturn < 1 Then
                    MsgBox(Support.ResourceStrings.GetString(49113))
                    Exit Sub
                End If

                ' pOpenEditor is set only while the operation is open, so the Catch aborts an
                ' operation that has started and never one that has already stopped.
                pEditor.StartOperation()
                pOpenEditor = pEditor
                pAppRef = CType(Support.MapSession.MxApplication, AppRef)
                bReturn = Support.MapSession.GenFunRunner.ET_ReshapePolygon(pFeatureLayer, pEditPolygon, iPriority, pInvalidArea, pPoint, pAppRef)

                pEditor.StopOperation(Support.ResourceStrings.GetString(49283))
                pOpenEditor = Nothing
                Call Support.TableRefresher.ET_RefreshTable(pFeatureLayer)

                ' After the table refresh, the sketch area is invalidated in every screen cache so
                ' the reshaped feature is redrawn.
                pInvalidArea.Display = pEditor.Display
                pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)
            End If
            Exit Try

        Catch
            If Not pOpenEditor Is Nothing Then
                pOpenEditor.AbortOperation()
                pOpenEditor = Nothing
            End If
            ReDim sError(6)
            sError(0) = Support.ResourceStrings.GetString(339)
            sError(1) = Err.Number
            sError(2) = Support.ResourceStrings.GetString(352)
            sError(3) = Err.Description
            sError(4) = Support.ResourceStrings.GetString(357)
            sError(5) = Err.Source
            sError(6) = Support.ResourceStrings.GetString(2212)
            MsgBox(String.Concat(sError))

        Finally
            ' m_pFeedback is cleared on every exit path, including early exits, so the next mouse
            ' down starts a new polygon.
            Call Support.MapHelpers.ETReleaseObject(pDoc)
            Call Support.MapHelpers.ETReleaseObject(pMap)

            pFeatureLayer = Nothing
            pEditLayers = Nothing
            pGeoDataset = Nothing
            pSpat = Nothing
            pFeatureClass = Nothing
            m_pFeedback = Nothing
        End Try

    End Sub
#End Region
End Class
End Namespace
