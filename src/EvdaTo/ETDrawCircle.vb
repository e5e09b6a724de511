' Implements an ArcMap editing tool that builds a circle and hands it, as a polygon, to an
' external runner that writes it into the editor's current layer as a polygon feature or as
' polyline features. Mouse events drive the drawing: OnMouseMove tracks and snaps the cursor,
' OnMouseDown either starts a rubber-band circle feedback or, in radius mode, builds a
' fixed-radius circle at once, and OnMouseUp stops the feedback and passes its curve on. Keys
' switch between radius and drag mode, take a typed radius or center, and edit densify tolerances
' and attribute settings kept in SettingsAccessor. Shared fields carry the cursor point, center,
' radius and mode flags between these events, and OnClick must run before the mouse and key
' handlers because it fills the display transformation and status bar they use.
' CreateCircleFeature is the one path every circle takes: densify, project, simplify, then add
' inside one editor operation.
Imports System.IO
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry

Imports ESRI.ArcGIS.Editor

Imports Support

Namespace EvdaTo
''' <summary>
''' Registered as a COM class with the three fixed GUIDs below so ArcMap can create it by ProgId;
''' changing any GUID makes it a different component to COM.
''' </summary>
<ComClass(ETDrawCircle.ClassId, ETDrawCircle.InterfaceId, ETDrawCircle.EventsId)> _
<ProgId("RenveTia10.ETDrawCircle")> _
Public NotInheritable Class ETDrawCircle
    Inherits BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' The class GUID is also the value written into the category registration key, so it must stay
    ''' stable between builds.
    ''' </summary>
    Public Const ClassId As String = "6f6952f6-6f4c-42d7-bb88-51bcf28873da"
    Public Const InterfaceId As String = "bd2a62ac-a0f8-4f7f-9c9c-34302d7e8fc5"
    Public Const EventsId As String = "b0c8dc14-f931-425e-b916-cc62f04c1623"
#End Region

    ''' <summary>
    ''' Fills the BaseTool fields ArcMap reads for the button: category, caption, status message,
    ''' tooltip, name, help topic, bitmap and cursor, with all text taken from the resource table.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        m_category = ResourceStrings.GetString(71)
        m_caption = ResourceStrings.GetString(36532) 'localizable text
        m_message = ResourceStrings.GetString(36555) 'localizable text 
        m_toolTip = ResourceStrings.GetString(36628) 'localizable text
        m_name = ResourceStrings.GetString(36982) 'unique id, non-localizable (e.g. "MyCategory_MyTool")
        m_helpID = 1015

        m_helpFile = MapSession.HelpFilePath

        m_bitmap = ImageResources.circle_poly1

        ' The cursor is read from embedded image bytes; a failure is swallowed so construction
        ' still succeeds with the default cursor.
        Try
            Dim ms As New System.IO.MemoryStream(ImageResources.CROSS02)
            Me.m_cursor = New System.Windows.Forms.Cursor(ms)
        Catch ex As Exception
        End Try

    End Sub

#Region ""
    ' Member Variables
    Private m_pEditor As IEditor
    ''' <summary>
    ''' WithEvents lets the Handles clauses attach to editor events; the assignment in OnCreate is
    ''' what subscribes them.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' Assigned the focus map in OnClick so RefreshAfterDraw receives that map's AfterDraw events.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map
    Private m_blnEnabled As Boolean
    ''' <summary>
    ''' Draw-state marker tested and switched in RefreshAfterDraw.
    ''' </summary>
    Private m_strDrawState As String
    Private m_pActiveView As IActiveView
    Private m_pDisplayTransform As IDisplayTransformation
    Private m_pScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' Last cursor position in screen pixels, recorded by OnMouseMove and used by OnKeyUp to place
    ''' dialogs and default coordinates near the cursor.
    ''' </summary>
    Private m_intMouseX As Integer
    Private m_intMouseY As Integer
    Private m_blnActive As Boolean
    ''' <summary>
    ''' Rubber-band circle shown while dragging; Nothing when no drag is in progress, which
    ''' OnMouseMove and OnMouseUp test before using it.
    ''' </summary>
    Private m_pCircleFeedback As INewCircleFeedback
    Private m_pStartPoint As IPoint
    Private m_pStatusBar As IStatusBar
    Private m_pEnvelope As IEnvelope
    Private m_lngPointCount As Long
    Private m_pSnapEnvironment As ISnapEnvironment
    ''' <summary>
    ''' Latest snapped cursor location in map units; created in OnCreate so the first InvertAgent
    ''' call has a point.
    ''' </summary>
    Private m_pCurrentPoint As IPoint
    ''' <summary>
    ''' True once the snap agent has been drawn, so the next move erases it by inverting it again
    ''' before drawing at the new spot.
    ''' </summary>
    Private m_blnAgentShown As Boolean
    ''' <summary>
    ''' Chooses between the polygon and polyline add routines in CreateCircleFeature and between the
    ''' two attribute dialogs in OnKeyUp.
    ''' </summary>
    Private m_blnIsPolygon As Boolean
    ''' <summary>
    ''' When True a mouse press places a circle of m_dblRadius at once instead of starting a drag.
    ''' </summary>
    Private m_blnUseRadius As Boolean
    Private m_dblRadius As Double
    ''' <summary>
    ''' Set only by a valid C-key coordinate entry and cleared after a circle is made or on mouse
    ''' up, so a typed center serves one circle.
    ''' </summary>
    Private m_blnCenterSet As Boolean

    Private m_pCenterPoint As IPoint
    ''' <summary>
    ''' Center of the circle being made: the typed center if one is set, otherwise the snapped
    ''' cursor point at mouse down.
    ''' </summary>
    Private m_pAnchorPoint As IPoint
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and is hidden from COM clients itself.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Builds a key from a resource format string and the class GUID and registers it as an ArcMap
    ''' command; the unregister routine must build the identical key to remove it.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)

        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)

        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Runs once when ArcMap creates the tool. Non-ArcMap hooks leave it off; in ArcMap it caches
    ''' the editor, subscribes to its events and, if an edit session is already open, computes
    ''' enablement right away instead of waiting for OnStartEditing.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            If Not hook Is Nothing Then

                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = CType(hook, IMxApplication)

                    m_pEditor = EditorAccess.GetEditor()
                    m_pEditorEvents = m_pEditor

                    If m_pEditor.EditState = esriEditState.esriStateEditing Then
                        m_blnEnabled = GeoHelper.CheckLayerType(ResourceStrings.GetString(3078)) Or GeoHelper.CheckLayerTypeEx(ResourceStrings.GetString(2053), False, False)
                    End If

                    m_pCurrentPoint = New Point
                    ' The same editor object is used through its snapping interface, so
                    ' OnMouseMove snaps with the editor's snapping settings.
                    m_pSnapEnvironment = m_pEditor

                Else
                    m_enabled = False
                End If

            End If
        Catch ex As Exception
            ' Errors are shown in a message box rather than passed back to ArcMap.
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(71))
        End Try
    End Sub

    ''' <summary>
    ''' Always lets ArcMap switch away from this tool.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returning True tells ArcMap the right-click was handled, so no context menu appears.
    ''' </summary>
    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Reflects m_blnEnabled, which only the layer checks in OnCreate and the two editor event
    ''' handlers change.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_blnEnabled
        End Get
    End Property

    ''' <summary>
    ''' On each start of editing, re-tests the layers and, if usable, reads the current edit layer's
    ''' shape type: polyline turns polygon mode off, polygon turns it on, and any other shape keeps
    ''' the previous mode.
    ''' </summary>
    Private Sub UpdateEnabled() Handles m_pEditorEvents.OnStartEditing

        Try
            m_blnEnabled = GeoHelper.CheckLayerType(ResourceStrings.GetString(3078)) Or GeoHelper.CheckLayerTypeEx(ResourceStrings.GetString(2053), False, False)
            If m_blnEnabled = True Then
                Dim IELayer As IEditLayers
                Dim IFC As IFeatureClass

                IELayer = m_pEditor
                IFC = IELayer.CurrentLayer.FeatureClass

                If IFC.ShapeType = esriGeometryType.esriGeometryPolyline Then
                    m_blnIsPolygon = False
                ElseIf IFC.ShapeType = esriGeometryType.esriGeometryPolygon Then
                    m_blnIsPolygon = True
                End If
            End If


        Catch
            ' Any failure, such as having no current layer, disables the tool before the error is
            ' shown.
            m_blnEnabled = False
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546))
        End Try

    End Sub

    ''' <summary>
    ''' Same check as UpdateEnabled, run when another target layer is picked so polygon or polyline
    ''' mode follows it; here the error path leaves m_blnEnabled as computed.
    ''' </summary>
    Private Sub m_pEditorEvents_OnCurrentLayerChanged() Handles m_pEditorEvents.OnCurrentLayerChanged
        Try
            m_blnEnabled = GeoHelper.CheckLayerType(ResourceStrings.GetString(3078)) Or GeoHelper.CheckLayerTypeEx(ResourceStrings.GetString(2053), False, False)
            If m_blnEnabled = True Then
                Dim IELayer As IEditLayers
                Dim IFC As IFeatureClass

                IELayer = m_pEditor
                IFC = IELayer.CurrentLayer.FeatureClass

                If IFC.ShapeType = esriGeometryType.esriGeometryPolyline Then
                    m_blnIsPolygon = False
                ElseIf IFC.ShapeType = esriGeometryType.esriGeometryPolygon Then
                    m_blnIsPolygon = True
                End If
            End If
        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629))
        End Try
    End Sub

    ''' <summary>
    ''' After a map redraw, if the draw state equals the first resource marker, refreshes the view
    ''' once and switches to the second marker so the extra refresh does not repeat on the next
    ''' AfterDraw.
    ''' </summary>
    Private Sub RefreshAfterDraw(ByVal display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            If m_strDrawState = ResourceStrings.GetString(94) Then
                m_pActiveView.Refresh()
                m_strDrawState = ResourceStrings.GetString(101)
            End If

        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698))
        End Try
    End Sub
    ''' <summary>
    ''' Runs when the tool is selected: caches the focus map's view, screen display, display
    ''' transformation and the status bar for the mouse and key handlers, subscribes to map draw
    ''' events, resets the agent flag and re-reads the target layer's shape type.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pApp As IApplication = MapSession.MxApplication
        Dim pMxDoc As IMxDocument = pApp.Document

        Try
            m_pActiveView = pMxDoc.FocusMap
            m_pDisplayTransform = m_pActiveView.ScreenDisplay.DisplayTransformation
            m_pActiveViewEvents = pMxDoc.FocusMap
            m_pScreenDisplay = m_pActiveView.ScreenDisplay

            m_pStatusBar = pApp.StatusBar

            m_lngPointCount = 0
            m_blnAgentShown = False

            Dim pEditor As IEditLayers
            Dim pFC As IFeatureClass
            pEditor = m_pEditor
            pFC = pEditor.CurrentLayer.FeatureClass


            If pFC.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                m_blnIsPolygon = False
            ElseIf pFC.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
                m_blnIsPolygon = True
            End If

        Catch

        Finally
            ' The document reference is released whether or not setup succeeded.
            MapHelpers.ETReleaseObject(pMxDoc)
        End Try
    End Sub

    ''' <summary>
    ''' Runs keyboard commands on key release. Each dialog is placed with an envelope around the
    ''' last cursor position, and an error in any branch goes to the catch at the end.
    ''' </summary>
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

        Dim modCount As String = String.Empty

        Dim wbr As New ChoiceWithOptionsDialog
        Dim vbc As New NumericInputForm
        Dim insert As New DualInputDialog

        Dim pt As IPoint
        Dim pEnv As IEnvelope

        Dim dblD1 As Double, dblD2 As Double

        Dim pArc As ICircularArc = Nothing
        Dim pConst As IConstructCircularArc = Nothing

        Dim lgth As Boolean

        Try

            ' Converts the last mouse pixel position to map coordinates and widens its envelope
            ' slightly as the dialog placement hint.
            pt = m_pDisplayTransform.ToMapPoint(m_intMouseX, m_intMouseY)
            pEnv = pt.Envelope
            pEnv.Expand(1.1, 1.1, True)

            Select Case keyCode
                ' S key: shows both densify tolerances, splits the reply on a resource separator
                ' and saves the pair only when both parts are numeric, the first positive and the
                ' second not negative.
                Case Keys.S 'Density Tolerence
                    dblD1 = SettingsAccessor.Settings.DenTol1
                    dblD2 = SettingsAccessor.Settings.DenTol2
                    modCount = insert.getModalResult(ResourceStrings.GetString(12344), CStr(dblD1), CStr(dblD2), ResourceStrings.GetString(12359), ResourceStrings.GetString(12382), ResourceStrings.GetString(6825), ResourceStrings.GetString(6825), False, False, pEnv)

                    ' Element 0 of the split reply is the first tolerance and element 1 the
                    ' second; an empty reply gives a single empty element, which is not numeric
                    ' and ends with a message.
                    If IsNumeric(Split(modCount, ResourceStrings.GetString(12401))(0)) Then
                        dblD1 = Split(modCount, ResourceStrings.GetString(12401))(0)
                    Else
                        MsgBox(ResourceStrings.GetString(12404))
                        Exit Sub
                    End If

                    If IsNumeric(Split(modCount, ResourceStrings.GetString(12401))(1)) Then
                        dblD2 = Split(modCount, ResourceStrings.GetString(12401))(1)
                    Else
                        MsgBox(ResourceStrings.GetString(12404))
                        Exit Sub
                    End If

                    ' For example 0 and 0.5 is rejected because the first must exceed zero, while
                    ' 0.5 and 0 is accepted.
                    If dblD1 <= 0 Or dblD2 < 0 Then
                        MsgBox(ResourceStrings.GetString(12453))
                        Exit Sub
                    End If
                    'set density tolerance values
                    SettingsAccessor.Settings.DenTol1 = dblD1
                    SettingsAccessor.Settings.DenTol2 = dblD2

                    SettingsAccessor.Settings.Save()

                ' Key code 82 is the R key: turns on radius mode and asks for a radius, offering
                ' the current value to three decimals, which after a drag is the last dragged
                ' distance.
                Case 82 'Radius for Circle
                    'Set flag to indicate that we are drawing circles using a radius instead of defining each bnd point
                    m_blnUseRadius = True
                    m_pStatusBar.Message(0) = ResourceStrings.GetString(35904)
                    m_dblRadius = vbc.getModalResult(ResourceStrings.GetString(35939), FormatNumber(m_dblRadius, 3), ResourceStrings.GetString(6825), False, pEnv)

                    ' A radius of zero or less keeps radius mode on but stops here, so OnMouseDown
                    ' then neither builds a fixed circle nor starts a drag.
                    If m_dblRadius <= 0 Then
                        MsgBox(ResourceStrings.GetString(35964))
                        Exit Sub
                    Else
                        'If radius changes after having been centered....need to redraw
                        If m_blnCenterSet = True Then

                            ' With a center already typed, the new radius yields a circle at once;
                            ' m_blnCenterSet stays True, so the next press in radius mode builds
                            ' another circle at that center.
                            pConst = New CircularArc
                            pConst.ConstructCircle(m_pCenterPoint, m_dblRadius, False)
                            pArc = pConst

                            lgth = CreateCircleFeature(pArc)
                        End If


                    End If

                ' D key returns to drag mode, where a press starts the rubber-band circle and its
                ' size follows the mouse.
                Case Keys.D 'circles defined with a diamter not a radius
                    m_blnUseRadius = False
                    m_pStatusBar.Message(0) = ResourceStrings.GetString(36017)

                ' A key edits the stored attributes for later circles: the priority in polygon
                ' mode, converted between number and display text, or the geometry action in
                ' polyline mode; an empty reply keeps the old value and settings are saved either
                ' way.
                Case Keys.A 'Attributes
                    'Draws Attributes window
                    Dim intP As Short
                    Dim strP As String

                    If m_blnIsPolygon = True Then
                        'Circle as Polygon
                        intP = SettingsAccessor.Settings.Priority

                        strP = MapHelpers.PriorityToText(CStr(intP))

                        modCount = wbr.getModalResult(ResourceStrings.GetString(2058), ResourceStrings.GetString(2081), strP, pEnv, ResourceStrings.GetString(2112))

                        If Len(modCount) > 0 Then
                            intP = CShort(MapHelpers.TextToPriority(modCount))
                            SettingsAccessor.Settings.Priority = intP
                        End If
                    Else
                        'Circle as Polyline
                        strP = SettingsAccessor.Settings.Pl_PolygonAction
                        modCount = wbr.getModalResult(ResourceStrings.GetString(36048), ResourceStrings.GetString(1178), strP, pEnv, ResourceStrings.GetString(36087))

                        If Len(modCount) > 0 Then
                            SettingsAccessor.Settings.Pl_PolygonAction = modCount
                        End If
                    End If


                    SettingsAccessor.Settings.Save()

                ' Key code 67 is the C key: offers the cursor's map coordinates to five decimals
                ' as defaults, and on a numeric pair stores the center and marks it in red.
                Case 67 'Coordinate Center
                    'Draws model window.
                    pt = MapSession.MxApplication.Display.DisplayTransformation.ToMapPoint(m_intMouseX, m_intMouseY)
                    pEnv = pt.Envelope
                    pEnv.Expand(1.1, 1.1, True)

                    modCount = insert.getModalResult(ResourceStrings.GetString(36166), FormatNumber(pt.X, 5), FormatNumber(pt.Y, 5), ResourceStrings.GetString(36185), ResourceStrings.GetString(36188), ResourceStrings.GetString(6825), ResourceStrings.GetString(6825), True, True, pEnv)

                    If Len(modCount) > 0 Then
                        If Not IsNumeric(Split(modCount, ResourceStrings.GetString(12401))(0)) Or Not IsNumeric(Split(modCount, ResourceStrings.GetString(12401))(1)) Then
                            MsgBox(ResourceStrings.GetString(12404))
                            m_blnCenterSet = False
                        Else
                            Dim x As Double = Split(modCount, ResourceStrings.GetString(12401))(0)
                            Dim y As Double = Split(modCount, ResourceStrings.GetString(12401))(1)

                            pt = New Point

                            pt.PutCoords(x, y)

                            m_pCenterPoint = pt

                            MapGraphics.drawPnt(pt, System.Drawing.Color.Red)
                            m_blnCenterSet = True

                        End If

                    Else
                        ' An empty reply clears any earlier center.
                        MsgBox(ResourceStrings.GetString(36191))
                        m_blnCenterSet = False
                    End If


                    ' In radius mode with a positive radius, entering a center is enough: the
                    ' circle is built at once and the center cleared. Otherwise the center waits
                    ' for a press, which uses it as the anchor.
                    If m_blnCenterSet = True Then
                        If m_blnUseRadius = True Then

                            If m_dblRadius > 0 Then
                                pConst = New CircularArc
                                pConst.ConstructCircle(m_pCenterPoint, m_dblRadius, False)
                                pArc = pConst
                                lgth = CreateCircleFeature(pArc)
                                m_blnCenterSet = False
                                Exit Sub
                            End If

                        End If

                    End If

            End Select

        Catch
            ' Any failure in a key command is shown here instead of reaching ArcMap.
            MsgBox(Err.Description & ResourceStrings.GetString(106))
        End Try
    End Sub

    ''' <summary>
    ''' Empty: keyboard commands run only on key release in OnKeyUp.
    ''' </summary>
    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)


    End Sub


    ''' <summary>
    ''' Begins a circle at the anchor. In radius mode with a positive radius it builds the circle
    ''' immediately and drops the feedback, so the following OnMouseUp finds nothing to finish; in
    ''' drag mode it starts the feedback at the anchor.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim accs As Long
        Dim pEnv As IEnvelope
        Dim pPt As IPoint

        Try

            Dim state As Boolean = MapHelpers.IsEditorReady(m_pEditor)

            ' A new feedback is made on each press and bound to the editor's display; OnMouseMove
            ' moves it and OnMouseUp stops it.
            m_pCircleFeedback = New NewCircleFeedback
            m_pCircleFeedback.Display = m_pEditor.Display
            m_pAnchorPoint = m_pCurrentPoint

            If m_blnCenterSet = True Then
                m_pAnchorPoint = m_pCenterPoint
            End If

            If m_blnUseRadius = True Then
                'Drawing by radius
                If m_dblRadius > 0 Then
                    ' accs records progress from 1 to 5 so the error message shows how far the
                    ' method got.
                    accs = 1

                    Dim pConst2 As IConstructCircularArc
                    pConst2 = New CircularArc
                    pConst2.ConstructCircle(m_pAnchorPoint, m_dblRadius, False)

                    accs = 2
                    Dim pArc As ICircularArc
                    pArc = pConst2

                    Dim created As Boolean
                    created = CreateCircleFeature(pArc)

                    accs = 3
                    m_pCircleFeedback = Nothing

                    accs = 4
                End If
            Else
                ' The feedback is centered at the anchor, and its radius is the distance from
                ' there to wherever the cursor moves.
                m_pCircleFeedback.Start(m_pAnchorPoint)
            End If

            accs = 5

        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(36226) & accs)
        Finally
            pPt = Nothing
            pEnv = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Records the pixel position, converts it to map units, snaps it through the editor's snap
    ''' environment and redraws the snap agent. While a drag is in progress it moves the feedback
    ''' and reports the anchor-to-cursor distance, which is the circle's radius.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Try

            Dim ln As ILine

            m_intMouseX = X
            m_intMouseY = Y

            ' InvertAgent draws by inverting, so drawing at the old point again erases it; this
            ' must run before m_pCurrentPoint is replaced.
            If m_blnAgentShown = True Then
                m_pEditor.InvertAgent(m_pCurrentPoint, 0) 'if returning from panning or zooming
            End If

            m_blnAgentShown = True
            m_pCurrentPoint = m_pDisplayTransform.ToMapPoint(X, Y)

            'Snap
            Dim cap As Boolean = m_pSnapEnvironment.SnapPoint(m_pCurrentPoint)

            m_pEditor.InvertAgent(m_pCurrentPoint, 0)


            If m_pCircleFeedback Is Nothing = False Then
                m_pCircleFeedback.MoveTo(m_pCurrentPoint)
                If Not m_pStatusBar Is Nothing Then
                    ln = New Line
                    ln.PutCoords(m_pAnchorPoint, m_pCurrentPoint)
                    ' The distance is shown with ten decimals; for anchor (0, 0) and cursor (3, 4)
                    ' the bar shows 5.0000000000.
                    m_pStatusBar.Message(0) = ResourceStrings.GetString(36299) & FormatNumber(ln.Length, 10)
                    'Used if a user switches from defining box with a radius to by clicking each point.
                    'Doing this let's us use the ENTER command to define the distance/radius.
                    m_dblRadius = ln.Length
                End If
            End If

        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(36316))
        End Try
    End Sub


    ''' <summary>
    ''' Ends a drag: moves the feedback to the last snapped point, stops it to get the finished
    ''' curve and sends it to CreateCircleFeature. A typed center is cleared on every release, and
    ''' the feedback is dropped in Finally even when adding fails.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pa As Long
        Dim pCurve As ICurve

        Try

            If Not m_pCircleFeedback Is Nothing Then

                'Add final point then finish the feedback
                m_pCircleFeedback.MoveTo(m_pCurrentPoint)
                ' Stop returns the finished circle; when it returns Nothing no feature is
                ' attempted.
                pCurve = m_pCircleFeedback.Stop

                If Not pCurve Is Nothing Then

                    Dim created As Boolean
                    created = CreateCircleFeature(pCurve)

                End If

                'Release Feedback
                m_pCircleFeedback = Nothing
            End If

            m_blnCenterSet = False

        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(36385) & pa)

        Finally
            m_pCircleFeedback = Nothing
            pCurve = Nothing
        End Try


    End Sub

    ''' <summary>
    ''' Called when ArcMap repaints the tool; draws the snap agent at the current point on the given
    ''' device context so it stays visible.
    ''' </summary>
    Public Overrides Sub Refresh(ByVal hDC As Integer)
        '
        m_pEditor.InvertAgent(m_pCurrentPoint, hDC)
        '
    End Sub

    ''' <summary>
    ''' Double-click does nothing; circles finish on mouse up.
    ''' </summary>
    Public Overrides Sub OnDblClick()

    End Sub

    ''' <summary>
    ''' Turns a circular curve into a stored feature and returns the add routine's result, or False
    ''' on error. It wraps the curve in a polygon, densifies it unless the layer's data source type
    ''' matches one resource-named type and true arcs are on, sets the map's spatial reference and
    ''' projects into the layer's, simplifies, counts features through GeoHelper and runs the
    ''' polygon or polyline add routine inside one editor operation.
    ''' </summary>
    Private Function CreateCircleFeature(ByVal Geo As ICurve) As Boolean
        Dim True_Arcs As Boolean
        Dim priority As Short
        Dim pa As Long

        Dim dblDen1 As Double
        Dim dblDen2 As Double

        Dim DenType As Boolean
        Dim featureCount As Integer

        Dim pApp As IApplication
        Dim pMxDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pEditLayers As IEditLayers
        Dim pFeatureLayer As IFeatureLayer
        Dim pFeatureClass As IFeatureClass
        Dim pGeoDataset As IGeoDataset
        Dim pSpatialRef As ISpatialReference
        Dim pInvalidArea As IInvalidArea

        Dim pSeg As ISegment
        Dim pSegCol As ISegmentCollection
        Dim pPolyCurve As IPolycurve2
        Dim pPolygon As IPolygon

        Dim strGeometryAction As String = ResourceStrings.GetString(571)
        Dim modCount As String '

        Dim blnAddOverSO As Boolean
        Dim blnOpStarted As Boolean

        Try

            ' The external add runner is created on first use and kept in MapSession for later
            ' calls.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If

            '
            True_Arcs = SettingsAccessor.Settings.True_Arcs

            '
            If m_blnIsPolygon = True Then ' Draw as a Polygon
                'Get Attribute Values
                priority = SettingsAccessor.Settings.Priority

            Else ' Draw as a Polyline
                'Get Polygon/Polyline Action
                modCount = SettingsAccessor.Settings.Pl_PolygonAction

                ' Maps the stored polyline action to the action name passed to the polyline
                ' routine; the third and fifth values reuse the second and fourth names, and an
                ' unrecognised value keeps the name set at declaration.
                Select Case modCount
                    Case ResourceStrings.GetString(571)
                        DenType = True
                        strGeometryAction = ResourceStrings.GetString(571)
                    Case ResourceStrings.GetString(3083)
                        DenType = False
                        strGeometryAction = ResourceStrings.GetString(3083)
                    Case ResourceStrings.GetString(3094)
                        DenType = True
                        strGeometryAction = ResourceStrings.GetString(3083)
                    Case ResourceStrings.GetString(8994)
                        DenType = False
                        strGeometryAction = ResourceStrings.GetString(8994)
                    Case ResourceStrings.GetString(9005)
                        DenType = True
                        strGeometryAction = ResourceStrings.GetString(8994)
                End Select

            End If

            dblDen1 = SettingsAccessor.Settings.DenTol1
            dblDen2 = SettingsAccessor.Settings.DenTol2

            ' Both tolerances at zero become 0.1 each, so Densify is not given two zero limits; 0
            ' and 0.5 are kept as they are.
            If dblDen2 = 0 And dblDen1 = 0 Then
                dblDen2 = 0.1
                dblDen1 = 0.1
            End If

            pApp = MapSession.MxApplication
            pMxDoc = pApp.Document
            pMap = pMxDoc.FocusMap

            pEditLayers = m_pEditor
            pFeatureLayer = pEditLayers.CurrentLayer
            pFeatureClass = pFeatureLayer.FeatureClass

            'Declarations for Ending Action
            pGeoDataset = pFeatureLayer
            pSpatialRef = pGeoDataset.SpatialReference

            'now make sure of the Geo Type (Polygon/Polyline) returned
            pSeg = Geo
            ' A circle is one closed segment, so adding it to a new Polygon gives a single-ring
            ' polygon that can be densified, projected and simplified as a whole.
            pSegCol = New Polygon
            pSegCol.AddSegment(pSeg)

            pPolyCurve = pSegCol
            pInvalidArea = New InvalidArea

            ' DenType decided here is the flag used for densifying and the one passed to the
            ' polyline routine.
            If GeoHelper.GetDataSourceType(pFeatureClass) = ResourceStrings.GetString(19909) Then

                If True_Arcs = True Then
                    DenType = False
                Else
                    DenType = True
                End If
            Else
                DenType = True
            End If
            If DenType = True Then
                ' Densify replaces the arc with straight segments, taking dblDen1 as the maximum
                ' segment length and dblDen2 as the maximum deviation, in the units of the curve
                ' before projection.
                pPolyCurve.Densify(dblDen1, dblDen2)
                If pPolyCurve Is Nothing Then
                    CreateCircleFeature = False
                    Exit Function
                End If
            End If

            'Set Spatial Reference of PolyCurve to match that of the focus map
            pPolyCurve.SpatialReference = pMap.SpatialReference

            'Project PolyCurve to the spatial reference of target feature class
            pPolyCurve.Project(pSpatialRef)

            'Get Polylineal polygon from the polycurve
            pPolygon = pPolyCurve

            'Remove self intersect that could have formed from densifying
            Dim pTopOp As ITopologicalOperator2
            ' Clearing IsKnownSimple makes Simplify do its full work instead of trusting a stored
            ' simple flag.
            pTopOp = pPolygon
            pTopOp.IsKnownSimple = False
            pTopOp.Simplify()

            ' The count is taken before the edit operation opens and is passed only to the
            ' polyline routine.
            featureCount = GeoHelper.CountFeatures(pPolygon, pFeatureClass, pSpatialRef, ResourceStrings.GetString(266))

            ' blnOpStarted lets the catch abort only an operation that was really opened, so a
            ' failed add leaves no partial step in the edit history.
            m_pEditor.StartOperation()
            blnOpStarted = True

            blnAddOverSO = SettingsAccessor.Settings.AddressOver

            If m_blnIsPolygon = True Then 'Add Polygon
                ' Polygon mode passes the stored priority; polyline mode passes the action,
                ' densify flag, feature count and address setting instead.
                CreateCircleFeature = MapSession.GenFunRunner.ET_AddPolygonRun(pFeatureLayer, pPolygon, priority, pInvalidArea, MapSession.MxApplication)

            Else
                CreateCircleFeature = MapSession.GenFunRunner.ET_PolygonAsPolylineRun(pFeatureLayer, pPolygon, pInvalidArea, featureCount, DenType, strGeometryAction, blnAddOverSO, MapSession.MxApplication)

            End If


            ' Closing the operation before the table and screen refresh makes the whole add one
            ' undo step with a resource-named label.
            m_pEditor.StopOperation(ResourceStrings.GetString(36458))
            blnOpStarted = False

            ' The layer's table is refreshed so it shows the new features.
            TableRefresher.ET_RefreshTable(pFeatureLayer)

            ' The invalid area needs the editor's display before Invalidate can redraw it.
            pInvalidArea.Display = m_pEditor.Display
            ' This redraws every screen cache over the area the add routine recorded in
            ' pInvalidArea.
            pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)

        Catch
            ' On any error the message is shown, an open operation is aborted to roll back partial
            ' edits, and False is returned.
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(36485) & pa)
            If blnOpStarted = True Then
                m_pEditor.AbortOperation()
            End If
            CreateCircleFeature = False
            Exit Function
        Finally
            ' The document and map references are released whether the add succeeded or not; the
            ' other locals are only cleared.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)

            pEditLayers = Nothing
            pFeatureLayer = Nothing
            pGeoDataset = Nothing
            pSpatialRef = Nothing
            pFeatureClass = Nothing

            pInvalidArea = Nothing
            pSeg = Nothing
            pSegCol = Nothing
            pPolyCurve = Nothing

        End Try


    End Function

End Class
End Namespace
