' An ArcMap editing tool that adds a ring-shaped (donut) feature to the current edit layer, built
' from a circle and a ring width. The circle comes either from a mouse drag, with rubber-band
' feedback started in OnMouseDown and finished in OnMouseUp, or from keyboard dialogs in OnKeyUp
' that set a fixed radius, a typed centre, the ring width, densify tolerances and layer-specific
' options. Every path ends in Circ_CircularArc, which adds an inner ring, densifies, projects and
' simplifies the polygon, then passes it to the shared GenFunRunner inside a single editor
' operation. The handlers share the pp_ fields as state: OnCreate must run before OnClick, and
' OnClick must run before any mouse or key event, because those events use the display
' transformation, status bar and snap environment it caches.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Editor
Imports GenFunRuntime
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports Support

Namespace EvdaTo
<ComClass(ETDrawCircleDonut.ClassId, ETDrawCircleDonut.InterfaceId, ETDrawCircleDonut.EventsId), _
 ProgId("RenveTia10.ETDrawCircleDonut")> _
Public NotInheritable Class ETDrawCircleDonut
    Inherits BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs identify the class, its COM interface and its events interface, and are written
    ''' to the registry at registration, so changing them orphans existing registrations.
    ''' </summary>
    Public Const ClassId As String = "a39cbde7-16b8-4b7d-a298-deda57b7c55f"
    Public Const InterfaceId As String = "2dd5fb0a-e195-4586-b6d2-7237f8adde65"
    Public Const EventsId As String = "670da0dd-0688-4bdd-a1c3-b5e907443df8"
#End Region

    Private m_Editor As IEditor
    ''' <summary>
    ''' Declared WithEvents so that CheckGeom and CheckGeomSingle run when editing starts or when
    ''' the target layer changes.
    ''' </summary>
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    ''' <summary>
    ''' Assigned in OnClick to the focus map so that its AfterDraw event reaches
    ''' m_pActiveViewEvents_AfterDraw.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map

    ''' <summary>
    ''' Backs the Enabled property. It is set in OnCreate only if an edit session is already open,
    ''' and again by the editor event handlers.
    ''' </summary>
    Private m_bEnabled As Boolean
    Private pp_strSelToolName As String
    Private pp_ActiveView As IActiveView
    Private pp_DisplayTransformation As IDisplayTransformation
    Private pp_ScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' Last cursor position in screen pixels, saved by OnMouseMove so that OnKeyUp can place its
    ''' dialogs near the cursor.
    ''' </summary>
    Private pp_MouseX, pp_MouseY As Integer
    Private pp_HasStarted As Boolean
    ''' <summary>
    ''' Rubber-band circle feedback. OnMouseMove and OnMouseUp act only while this is not Nothing,
    ''' and OnMouseUp clears it in every case.
    ''' </summary>
    Private pp_CircleFB As INewCircleFeedback
    Private pp_LastPoint As IPoint
    Private pp_StatusBar As ESRI.ArcGIS.esriSystem.IStatusBar
    Private pp_Envelope As IEnvelope
    Private pp_xyPrecision As Long
    Private pp_SnapEnvironment As ISnapEnvironment
    ''' <summary>
    ''' Latest snapped map point under the cursor. It is also where the snap agent is drawn, and it
    ''' is the default circle centre on mouse down.
    ''' </summary>
    Private pp_Point As IPoint
    ''' <summary>
    ''' True while an agent drawn by InvertAgent is on screen. Inverting a second time at the same
    ''' point erases it, so this flag decides whether OnMouseMove must erase before drawing again.
    ''' </summary>
    Private pp_bFlash As Boolean
    ''' <summary>
    ''' True for a polygon layer and False for a polyline layer. Any other shape type leaves the
    ''' previous value unchanged.
    ''' </summary>
    Private pp_feattype As Boolean
    ''' <summary>
    ''' Fixed-radius mode, turned on by the R key and off by the D key. While it is on, a mouse down
    ''' adds a circle of pp_circleRad at once instead of starting a drag.
    ''' </summary>
    Private pp_circleToolStarted As Boolean
    ''' <summary>
    ''' Circle radius in map units. It is typed in through the R key, but any drag overwrites it on
    ''' each mouse move with the current drag length.
    ''' </summary>
    Private pp_circleRad As Double
    ''' <summary>
    ''' True once a typed centre has been accepted through key code 67. The next mouse down then
    ''' uses pp_circleCenterPoint instead of the cursor, and OnMouseUp resets the flag, so a typed
    ''' centre serves one circle.
    ''' </summary>
    Private pp_DrawMode As Boolean
    Private pp_circleCenterPoint As IPoint
    ''' <summary>
    ''' Centre chosen at mouse down. OnMouseMove measures the live radius from this point.
    ''' </summary>
    Private pp_PointDraw As IPoint
    ''' <summary>
    ''' Ring width in map units, which is the gap between outer and inner radius. Zero means not
    ''' set, and Circ_CircularArc then stores half the radius here, so the substitute carries over
    ''' to later circles.
    ''' </summary>
    Private pp_donutRad As Double

    ''' <summary>
    ''' Shared list of weak references to every constructed instance. Access is under SyncLock, and
    ''' the weak references do not keep instances alive.
    ''' </summary>
    Private Shared s_instanceTracking As New List(Of WeakReference)

#Region "Class Factory Component"

    ''' <summary>
    ''' Fills the BaseTool descriptor fields that ArcMap reads to show the tool. The helpID value is
    ''' passed through unchanged.
    ''' </summary>
    Public Sub New()
        SyncLock s_instanceTracking
            s_instanceTracking.Add(New WeakReference(Me))
        End SyncLock

        m_category = ETModName
        m_caption = ResourceStrings.GetString(37584)
        m_message = "Draw Circle and Donut Freehand"
        m_toolTip = "Draw Circle and Donut Freehand"
        m_name = "Create Circle Donut"
        m_helpID = 1016
        m_helpFile = MapSession.HelpFilePath

        ' Add resource bitmap name
        m_bitmap = ImageResources.circle_donut1

        ' If the embedded cursor cannot be loaded, the exception is swallowed and m_cursor stays
        ' unassigned.
        Try
            ' Set cursor from embedded resource
            Dim ms_Cursor As New System.IO.MemoryStream(ImageResources.CROSS02)
            m_cursor = New System.Windows.Forms.Cursor(ms_Cursor)
        Catch ex As System.Exception

        End Try
    End Sub

    ''' <summary>
    ''' Called during COM registration of the assembly so the class is added to the ArcGIS component
    ''' category and shows up in ArcMap.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' Forms the category key by formatting ETComCat with the type's GUID. Unregistration builds
    ''' the same string, so the two stay symmetric.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal o As Type)
        Dim s As String = System.String.Format(ETComCat, o.GUID)
        MxCommands.Register(s)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal o As Type)
        Dim s As String = System.String.Format(ETComCat, o.GUID)
        MxCommands.Unregister(s)
    End Sub

#End Region

    ''' <summary>
    ''' Only an IMxApplication hook gets initialised here. It stores the application, takes the
    ''' editor, and casts it to the Editor class so the WithEvents handlers receive events. Any
    ''' other non-null hook clears the base m_enabled field.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = hook

                    m_Editor = EditorAccess.GetEditor()

                    m_pEditorEvents = CType(m_Editor, ESRI.ArcGIS.Editor.Editor)

                    If m_Editor.EditState = esriEditState.esriStateEditing Then
                        ' Or does not short-circuit, so both licence checks always run. The tool
                        ' is enabled if either one passes.
                        m_bEnabled = GeoHelper.ETCheckExtension("ArcInfo") Or GeoHelper.ETCheckExtension("ArcEditor", False, False)
                    End If

                    pp_Point = New ESRI.ArcGIS.Geometry.Point

                    ' Snap environment from the editor, used by OnMouseMove to snap the cursor
                    ' point in place.
                    pp_SnapEnvironment = CType(m_Editor, ISnapEnvironment)

                    Exit Sub
                End If
                Me.m_enabled = False
            End If

        Catch ex As System.Exception
            ' Any failure during setup is reported with a message box and is not rethrown, so the
            ' tool is still created.
            MsgBox(Err.Description, , ETModName)
        End Try
    End Sub

    ''' <summary>
    ''' Always allows the tool to be switched off. No drag or dialog state is cleared at that point.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returning True reports the right-click as handled by the tool.
    ''' </summary>
    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bEnabled
        End Get
    End Property

    ''' <summary>
    ''' Runs when editing starts. It re-evaluates the licence and records whether the current layer
    ''' is a polygon or a polyline. Any error, including the case of no current layer, disables the
    ''' tool.
    ''' </summary>
    Private Sub CheckGeom() Handles m_pEditorEvents.OnStartEditing
        Try
            m_bEnabled = GeoHelper.ETCheckExtension("ArcInfo") Or GeoHelper.ETCheckExtension("ArcEditor", False, False)

            If m_bEnabled Then
                Dim editlayers As IEditLayers = m_Editor
                Dim featLayPoly As IFeatureClass = editlayers.CurrentLayer.FeatureClass
                If featLayPoly.ShapeType = esriGeometryType.esriGeometryPolyline Then
                    pp_feattype = False
                ElseIf featLayPoly.ShapeType = esriGeometryType.esriGeometryPolygon Then
                    pp_feattype = True
                End If
            End If

        Catch ex As Exception
            m_bEnabled = False
            MsgBox(ResourceStrings.GetString(339) & Err.Number & " - " & Err.Description & vbNewLine & _
                   " - Error Source: " & Err.Source & ResourceStrings.GetString(4546))
        End Try
    End Sub
    ''' <summary>
    ''' Same check as CheckGeom, but run when the edit target layer changes. Unlike CheckGeom, an
    ''' error here leaves m_bEnabled at the value just computed.
    ''' </summary>
    Private Sub CheckGeomSingle() Handles m_pEditorEvents.OnCurrentLayerChanged
        Try
            m_bEnabled = GeoHelper.ETCheckExtension("ArcInfo") Or GeoHelper.ETCheckExtension("ArcEditor", False, False)
            If m_bEnabled Then
                Dim editlayers As IEditLayers = m_Editor
                Dim featLayPoly As IFeatureClass = editlayers.CurrentLayer.FeatureClass
                If featLayPoly.ShapeType = esriGeometryType.esriGeometryPolyline Then
                    pp_feattype = False
                ElseIf featLayPoly.ShapeType = esriGeometryType.esriGeometryPolygon Then
                    pp_feattype = True
                End If
            End If
        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & " - " & Err.Description & vbNewLine & _
                   " - Error Source: " & Err.Source & ResourceStrings.GetString(4629))
        End Try
    End Sub
    ''' <summary>
    ''' When pp_strSelToolName holds the undo-extent marker, the view is refreshed once. The marker
    ''' is then replaced so that the AfterDraw caused by that refresh does not trigger another
    ''' refresh.
    ''' </summary>
    Private Sub m_pActiveViewEvents_AfterDraw(ByVal Display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try

            If pp_strSelToolName = _bcUndoExtentMapExtent Then

                pp_ActiveView.Refresh() ' This causes the Map to be redrawn

                pp_strSelToolName = GEN_UNDOBCSTRING

            End If

        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & " - " & Err.Description & vbNewLine & _
                   " - Error Source: " & Err.Source & ResourceStrings.GetString(4698))
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the user picks the tool. It caches the active view, display transformation, screen
    ''' display and status bar that the mouse and key handlers depend on. It also hooks the map's
    ''' draw events and reads the target layer's shape type.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pApp As IApplication = MapSession.MxApplication
        Dim pMxDoc As IMxDocument = pApp.Document

        Try

            pp_ActiveView = pMxDoc.FocusMap
            pp_DisplayTransformation = pp_ActiveView.ScreenDisplay.DisplayTransformation
            m_pActiveViewEvents = pMxDoc.FocusMap
            pp_ScreenDisplay = pp_ActiveView.ScreenDisplay
            pp_StatusBar = pApp.StatusBar
            ' Resetting pp_bFlash means the first mouse move after activation draws the agent
            ' without first trying to erase an earlier one.
            pp_xyPrecision = 0
            pp_bFlash = False

            Dim editlayers As IEditLayers = m_Editor
            Dim featLayPoly As IFeatureClass = editlayers.CurrentLayer.FeatureClass
            If featLayPoly.ShapeType = esriGeometryType.esriGeometryPolyline Then
                pp_feattype = False
            ElseIf featLayPoly.ShapeType = esriGeometryType.esriGeometryPolygon Then
                pp_feattype = True
            End If


        Catch
            MsgBox(Err.Description, , ETModName)
        Finally
            ' Only the document reference is released. The view and display objects taken from it
            ' stay cached in fields.
            MapHelpers.ETReleaseObject(pMxDoc)
        End Try
    End Sub

    ''' <summary>
    ''' Each press creates a fresh feedback object. The centre is the snapped cursor point, or the
    ''' typed centre when pp_DrawMode is set.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim etar_count As Long
        Dim bInEdit As Boolean
        Dim pEnv As IEnvelope
        Dim pPoint As IPoint
        Try
            bInEdit = MapHelpers.ETIsInPlaceEditing(m_Editor)
            pp_CircleFB = New NewCircleFeedback

            pp_CircleFB.Display = m_Editor.Display

            pp_PointDraw = pp_Point
            If pp_DrawMode = True Then
                pp_PointDraw = pp_circleCenterPoint
            End If

            ' In fixed-radius mode with a positive radius, the circle is added at once and the
            ' feedback is discarded, so OnMouseUp finds nothing to finish. With a radius of zero
            ' or less in this mode, nothing is started or added.
            If pp_circleToolStarted Then
                If pp_circleRad > 0 Then
                    ' etar_count records how far the handler got, and the error message shows that
                    ' number.
                    etar_count = 1
                    Dim pCircArc As ICircularArc
                    Dim pConstArc As IConstructCircularArc
                    pConstArc = New CircularArc
                    ' The last argument requests a clockwise circle through the full 360 degrees
                    ' around the centre.
                    pConstArc.ConstructCircle(pp_PointDraw, pp_circleRad, False)
                    etar_count = 2
                    pCircArc = CType(pConstArc, ICircularArc)
                    ' Add this circle donut
                    Dim bFinished As Boolean = Circ_CircularArc(pCircArc)
                    etar_count = 3
                    pp_CircleFB = Nothing
                    etar_count = 4
                End If
            Else
                ' Starts the rubber band at the centre. The radius then follows the cursor through
                ' OnMouseMove.
                pp_CircleFB.Start(pp_PointDraw)
            End If

            etar_count = 5
            Exit Sub
        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & " - " & Err.Description & vbNewLine & _
               " - Error Source: " & Err.Source & "(MouseDown)" & etar_count)
        Finally
            pPoint = Nothing
            pEnv = Nothing
        End Try


    End Sub

    ''' <summary>
    ''' Erases the previous agent by inverting it at its old position, converts the pixel position
    ''' to map coordinates, and snaps the point in place before drawing the agent there.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            Dim pLine As ESRI.ArcGIS.Geometry.ILine
            pp_MouseX = X
            pp_MouseY = Y
            If pp_bFlash Then m_Editor.InvertAgent(pp_Point, 0)
            pp_bFlash = True
            ' The map point is created from the raw pixel position and may then be moved by
            ' SnapPoint, so feedback and radius use the snapped location.
            pp_Point = pp_DisplayTransformation.ToMapPoint(X, Y)
            Dim bSnapped As Boolean = pp_SnapEnvironment.SnapPoint(pp_Point)
            m_Editor.InvertAgent(pp_Point, 0)
            If Not pp_CircleFB Is Nothing Then
                pp_CircleFB.MoveTo(pp_Point)
                If Not pp_StatusBar Is Nothing Then
                    pLine = New Line
                    ' The radius is the straight-line distance from the centre to the snapped
                    ' cursor. For a centre at (100, 200) and a cursor at (103, 204), the length is
                    ' 5 and the status bar shows "Radius: 5.0000000000".
                    pLine.PutCoords(pp_PointDraw, pp_Point)
                    pp_StatusBar.Message(0) = "Radius: " & FormatNumber(pLine.Length, 10)
                    ' pp_circleRad is updated only when a status bar is available, so without one
                    ' the stored radius does not follow the drag.
                    pp_circleRad = pLine.Length
                End If
            End If
        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & " - " & Err.Description & vbNewLine & _
               " - Error Source: " & Err.Source & "(MouseMove)")
        End Try
    End Sub

    ''' <summary>
    ''' Finishes a drag at the last snapped point. Stop returns the circular arc, which becomes the
    ''' outer ring of the donut.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim etar_count As Long
        Dim pCircArc As ICircularArc
        Try
            If Not pp_CircleFB Is Nothing Then
                pp_CircleFB.MoveTo(pp_Point)

                pCircArc = pp_CircleFB.Stop()

                If Not pCircArc Is Nothing Then
                    ' Add this circle donut
                    Dim bFinished As Boolean = Circ_CircularArc(pCircArc)
                End If

                pp_CircleFB = Nothing
            End If
            ' A typed centre is used for a single circle, so draw mode ends with every mouse up,
            ' even when no drag was active.
            pp_DrawMode = False
        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & " - " & Err.Description & vbNewLine & _
               " - Error Source: " & Err.Source & "(MouseUp)" & etar_count)
        Finally
            ' The feedback is cleared again here so that an exception after Stop cannot leave a
            ' stale rubber band for the next OnMouseMove.
            pp_CircleFB = Nothing
            pCircArc = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Repaints the agent at its current position when ArcMap redraws the tool, so the inverted
    ''' drawing stays in step with pp_bFlash.
    ''' </summary>
    Public Overrides Sub Refresh(ByVal hDC As Integer)
        m_Editor.InvertAgent(pp_Point, hDC)
    End Sub

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        ' See http://msdn2.microsoft.com/en-us/library/system.windows.forms.keys.aspx for key constants
        Dim modalString As String = String.Empty
        Dim pLF As New ChoiceWithOptionsDialog
        Dim pME As New NumericInputForm
        Dim pUI As New DualInputDialog
        Dim pTransPoint As IPoint
        Dim pEnv As IEnvelope
        Try
            ' Dialogs are positioned with an envelope built around the cursor's map point and
            ' expanded by a factor of 1.1.
            pTransPoint = pp_DisplayTransformation.ToMapPoint(pp_MouseX, pp_MouseY)
            pEnv = pTransPoint.Envelope
            pEnv.Expand(1.1, 1.1, True)

            Select Case keyCode

                ' The dialog returns both fields as one string. It is split on the separator from
                ' resource string 12401, and a result with no separator makes index 1 throw, which
                ' the outer Catch reports.
                Case Keys.S
                    ' Check that the keyCode captured by the KeyUp is indeed "S"

                    Dim d1, d2 As Double

                    ' Despite the X , Y prompt, this key edits the two Densify tolerances, one in
                    ' each field of the dialog.
                    d1 = SettingsAccessor.Settings.DenTol1
                    d2 = SettingsAccessor.Settings.DenTol2

                    modalString = pUI.getModalResult("Enter Point as X , Y", _
                                                   CStr(d1), CStr(d2), "Format: X1 , Y1", "The X and Y values MUST be delimited by a comma"", and a space ""," & _
                                                   " otherwise no new feature will be created.", "", "", False, False, pEnv)
                    ' Check that a valid entry has been made to the modeless form
                    If Not IsNumeric(Split(modalString, ResourceStrings.GetString(12401))(0)) Then
                        MsgBox("Point must be entered as X , Y")
                        Exit Sub
                    Else
                        d1 = CDbl(Split(modalString, ResourceStrings.GetString(12401))(0))
                    End If

                    If Not IsNumeric(Split(modalString, ResourceStrings.GetString(12401))(1)) Then
                        MsgBox("Point must be entered as X , Y")
                        Exit Sub
                    Else
                        d2 = CDbl(Split(modalString, ResourceStrings.GetString(12401))(1))

                    End If
                    ' The first tolerance must be greater than zero, while the second may be zero.
                    ' A rejected entry exits before either value is saved.
                    If d1 <= 0 Or d2 < 0 Then
                        MsgBox("X and Y values must be positive.")
                        Exit Sub
                    End If

                    SettingsAccessor.Settings.DenTol1 = d1
                    SettingsAccessor.Settings.DenTol2 = d2

                    ' Saves both tolerances right away, and Circ_CircularArc reads them again for
                    ' each circle it builds.
                    SettingsAccessor.Settings.Save()

                    ' Check that keyCode indeed is "R" - to be used for getting a value for the radius
                Case 82
                    ' Fixed-radius mode is turned on before the radius is validated, so a rejected
                    ' radius leaves the mode on with a value of zero or less, and mouse downs then
                    ' add nothing.
                    pp_circleToolStarted = True

                    pp_StatusBar.Message(0) = "Press 'S' or click to enter circle center point. "
                    pp_circleRad = pME.getModalResult("Enter Circle Radius", _
                                                    FormatNumber(pp_circleRad, 3), "", False, pEnv)
                    ' Check that a valid entry has been made to the modeless form
                    If pp_circleRad <= 0 Then
                        MsgBox("Radius must be a positive value. " & vbNewLine & "Default will be used.")
                        Exit Sub
                    End If

                    ' If a typed centre is already waiting, the circle is added at once from that
                    ' centre and the new radius.
                    If pp_DrawMode = True Then
                        Dim pCircArc As ICircularArc
                        Dim pConstArc As IConstructCircularArc
                        pConstArc = New CircularArc
                        pConstArc.ConstructCircle(pp_circleCenterPoint, pp_circleRad, False)
                        pCircArc = CType(pConstArc, ICircularArc)
                        ' Add this circle
                        Dim bFinished As Boolean = Circ_CircularArc(pCircArc)

                    End If

                ' Returns to drag mode. pp_circleRad keeps its value but is no longer used by
                ' OnMouseDown.
                Case Keys.D
                    pp_circleToolStarted = False
                    pp_StatusBar.Message(0) = "Draw current polygon everywhere in current extent"

                    ' Check if keyCode is 'A' to choose the polygon simplification priority
                    ' or the polygon - polyline conversion
                Case Keys.A
                    ' For a polygon layer this key picks the simplification priority. For a
                    ' polyline layer it picks the polygon-to-polyline conversion action, which
                    ' Circ_CircularArc maps to its attribute and stream settings.
                    Dim iPriority As Short
                    Dim strList As String
                    If pp_feattype = True Then

                        iPriority = SettingsAccessor.Settings.Priority
                        strList = MapHelpers.modArrToStr(CStr(iPriority))
                        modalString = pLF.getModalResult("Polygon Simplification - Priority", _
                                      "Select Priority:", strList, pEnv, "Highest Resolution I (Deleting repeated vertices)")

                        ' Assign 'selected' priority object to database Prioritisation setting.

                        If Len(modalString) > 0 Then
                            ' The chosen list entry is converted back to its numeric priority. An
                            ' empty result, as from a cancelled dialog, keeps the stored priority.
                            iPriority = CShort(MapHelpers.modArrToNum(modalString))
                            SettingsAccessor.Settings.Priority = iPriority

                        End If

                    Else
                        strList = SettingsAccessor.Settings.Pl_PolygonAction


                        modalString = pLF.getModalResult("Polygon - Polyline Conversion", _
                                    "Select Choice:", strList, pEnv, "Create Polygon")

                        If Len(modalString) > 0 Then
                            SettingsAccessor.Settings.Pl_PolygonAction = modalString
                        End If
                    End If
                    ' Settings are saved on both branches, even when nothing was changed.
                    SettingsAccessor.Settings.Save()


                ' Asks for a centre, with the cursor's map coordinates to five decimals as the
                ' default. A valid entry is stored, marked in red on the map, and turns on draw
                ' mode.
                Case 67
                    Dim pTransPoint1 As IPoint
                    pTransPoint1 = MapSession.MxApplication.Display.DisplayTransformation.ToMapPoint(pp_MouseX, pp_MouseY)

                    pEnv = pTransPoint1.Envelope
                    pEnv.Expand(1.1, 1.1, True)

                    modalString = pUI.getModalResult("Enter Cursor Starting Location: X , Y", _
                                                   FormatNumber(pTransPoint1.X, 5), FormatNumber(pTransPoint1.Y, 5), "" & _
                                                   "Format: X1 , Y1", "The X and Y values MUST be delimited by a comma"", and a space ""," & _
                                                   " otherwise no new feature will be created.", "", "", True, True, pEnv)

                    If Len(modalString) > 0 Then
                        ' Check that a valid entry has been made to the modeless form
                        'retrieve the values for x and y from the two fields of the result

                        If Not IsNumeric(Split(modalString, ResourceStrings.GetString(12401))(0)) Or Not IsNumeric(Split(modalString, ResourceStrings.GetString(12401))(1)) Then
                            MsgBox("Point must be entered as X , Y")
                            pp_DrawMode = False
                        Else

                            Dim d_Y, d_X As Double
                            d_X = CDbl(Split(modalString, ResourceStrings.GetString(12401))(0))
                            d_Y = CDbl(Split(modalString, ResourceStrings.GetString(12401))(1))


                            ' Construct a point based on the user's input for X and Y
                            Dim PPoint As IPoint = New ESRI.ArcGIS.Geometry.Point
                            PPoint.PutCoords(d_X, d_Y)
                            pp_circleCenterPoint = PPoint
                            MapGraphics.drawPnt(PPoint, Color.Red)

                            pp_DrawMode = True


                            ' If fixed-radius mode is on and the radius is positive, the circle is
                            ' added at once and draw mode ends. Otherwise the typed centre waits
                            ' for the next mouse down or R entry.
                            If pp_DrawMode Then
                                If pp_circleToolStarted = True Then
                                    If pp_circleRad > 0 Then
                                        Dim pCircArc As ICircularArc
                                        Dim pConstArc As IConstructCircularArc
                                        pConstArc = New CircularArc
                                        pConstArc.ConstructCircle(pp_circleCenterPoint, pp_circleRad, False)
                                        pCircArc = CType(pConstArc, ICircularArc)
                                        ' Add this circle
                                        Dim bFinished As Boolean = Circ_CircularArc(pCircArc)
                                        pp_DrawMode = False

                                        Exit Sub
                                    End If
                                End If
                            End If
                        End If

                    Else
                        MsgBox("A point must be entered." & vbNewLine & _
                                    "No new feature will be created.")
                        ' An empty entry cancels any pending typed centre.
                        pp_DrawMode = False
                    End If

                ' Sets the ring width. A value of zero or less stores 0, which Circ_CircularArc
                ' treats as half the radius.
                Case 87
                    Dim inFill As Double
                    inFill = pME.getModalResult("Enter desired buffer distance in mapunits.", _
                                                FormatNumber(pp_donutRad, 10), "", False, pEnv)

                    If inFill <= 0 Then
                        MsgBox("Circle buffer distance must be a positive value. " & vbNewLine & "Default will be used.")
                        pp_donutRad = 0
                        Exit Sub
                    Else
                        pp_donutRad = inFill
                    End If

            End Select

        Catch ex As Exception
            ' Any error in a key handler is shown as its description only, and the tool keeps
            ' running.
            MsgBox(Err.Description & vbNewLine)
        End Try

    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    Public Overrides Sub OnDblClick()
    End Sub

    ''' <summary>
    ''' Turns a circular arc into a donut polygon and stores it in the current edit layer. It
    ''' returns the runner's result, or False when an error occurs or densification leaves no
    ''' geometry.
    ''' </summary>
    Private Function Circ_CircularArc(ByVal pCircArc As ICircularArc) As Boolean
        Dim bCreateAtt As Boolean
        Dim iPriority As Short
        Dim etar_count As Long
        Dim bComplete As Boolean
        Dim bOperationOpen As Boolean
        Dim editlayers As IEditLayers
        Dim pFC As IFeatureClass
        Dim pFLay As IFeatureLayer
        Dim pGeoData As IGeoDataset
        Dim pSpatRef As ISpatialReference
        Dim pInvalidArea As IInvalidArea
        Dim pMap As IMap = Nothing
        Dim pMxDoc As IMxDocument = Nothing
        Dim pPolyCurve As IPolycurve2
        Dim pPolygon As IPolygon
        Dim pSegColl As ISegmentCollection
        Dim pSegment As ISegment
        Dim lineAction As String = _cl_StreamType_Arc
        Try
            ' The runner is created on first use and shared through MapSession.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New TGTEGenFunRun
            End If

            Dim lineRad As Double
            Dim bTrueArcs As Boolean
            Dim strPolygonAction As String

            Dim DenTol1, DenTol2 As Double

            bTrueArcs = SettingsAccessor.Settings.True_Arcs
            ' A polygon layer needs only the priority. For a polyline layer, the stored action
            ' decides whether attributes are created and which stream type the runner uses. An
            ' action matching no case leaves bCreateAtt False and lineAction at its initial arc
            ' type.
            If pp_feattype = True Then 'if polygon
                iPriority = SettingsAccessor.Settings.Priority
            Else
                strPolygonAction = SettingsAccessor.Settings.Pl_PolygonAction
                Select Case strPolygonAction
                    Case _cl_StreamType_Arc
                        bCreateAtt = True
                        lineAction = _cl_StreamType_Arc
                    Case _cl_StreamType_Vertices
                        bCreateAtt = False
                        lineAction = _cl_StreamType_Vertices
                    Case _cl_PolylineType_True_Arcs
                        bCreateAtt = True
                        lineAction = _cl_StreamType_Vertices
                    Case _cl_PolylineType_Vertices
                        bCreateAtt = False
                        lineAction = _cl_PolylineType_Vertices
                    Case _cl_NONE
                        bCreateAtt = True
                        lineAction = _cl_PolylineType_Vertices
                End Select
            End If

            DenTol1 = SettingsAccessor.Settings.DenTol1
            DenTol2 = SettingsAccessor.Settings.DenTol2

            ' When both stored tolerances are zero, 0.1 is used for each in this call only, and
            ' the stored settings are not changed.
            If DenTol2 = 0 And DenTol1 = 0 Then
                DenTol2 = 0.1
                DenTol1 = 0.1
            End If

            etar_count = 2

            Dim pCentPoint As IPoint = pCircArc.CenterPoint

            lineRad = pCircArc.Radius

            etar_count = 21

            Dim pApp As IApplication = MapSession.MxApplication
            pMxDoc = CType(pApp.Document, IMxDocument)
            pMap = pMxDoc.FocusMap

            editlayers = m_Editor
            pFLay = editlayers.CurrentLayer
            etar_count = 24

            pFC = pFLay.FeatureClass

            pGeoData = pFLay
            etar_count = 25

            pSpatRef = pGeoData.SpatialReference

            ' The given arc becomes the outer ring on its own, so it must be a full circle for the
            ' ring to close.
            pSegment = CType(pCircArc, ISegment)
            etar_count = 3

            Dim pGeomColl As IGeometryCollection
            pGeomColl = New ESRI.ArcGIS.Geometry.Polygon
            Dim pRing As ISegmentCollection
            pRing = New ESRI.ArcGIS.Geometry.Ring
            pRing.AddSegment(pSegment)
            pGeomColl.AddGeometry(pRing)

            ' A ring width of zero, or one at least as large as the radius, becomes half the
            ' radius and is kept for later circles. A radius of 10 with width 0 gives width 5 and
            ' inner radius 5, and a radius of 10 with width 12 also gives width 5.
            If pp_donutRad = 0 Then
                MsgBox("No Buffer Distance entered - line half its radius will be used.")
                pp_donutRad = lineRad / 2
            End If
            If lineRad <= pp_donutRad Then
                MsgBox("Buffer distance is too large-line half its radius will be used.")
                pp_donutRad = lineRad / 2
            End If

            Dim pConstArc2 As IConstructCircularArc
            pConstArc2 = New CircularArc
            ' The inner ring shares the outer centre, with a radius equal to the outer radius
            ' minus the ring width.
            pConstArc2.ConstructCircle(pCentPoint, lineRad - pp_donutRad, False)
            pSegment = CType(pConstArc2, ISegment)
            pRing = New ESRI.ArcGIS.Geometry.Ring
            pRing.AddSegment(pSegment)
            pGeomColl.AddGeometry(pRing)

            pPolyCurve = CType(pGeomColl, IPolycurve2)
            pInvalidArea = New ESRI.ArcGIS.Carto.InvalidArea

            Dim bUseTrueArcs As Boolean
            ' True arcs are kept only when the layer's data source type equals the type named by
            ' resource string 19909 and the True_Arcs setting is on. In every other case the curve
            ' is densified.
            If GeoHelper.GetDataSourceType(pFC) = ResourceStrings.GetString(19909) Then
                If bTrueArcs Then
                    bUseTrueArcs = False
                Else
                    bUseTrueArcs = True
                End If
            Else
                bUseTrueArcs = True
            End If

            If bUseTrueArcs Then
                ' Densify takes the maximum segment length and the maximum deviation, so smaller
                ' tolerances give more vertices.
                pPolyCurve.Densify(DenTol1, DenTol2)
                If pPolyCurve Is Nothing Then
                    Return False
                End If
            End If
            ' The rings were built in map coordinates. They are tagged with the map's spatial
            ' reference before being projected into the layer's reference, so the stored shape
            ' lines up with what was drawn.
            pPolyCurve.SpatialReference = pMap.SpatialReference
            pPolyCurve.Project(pSpatRef)

            pPolygon = CType(pPolyCurve, IPolygon)
            Dim pTopoOp As ITopologicalOperator2
            pTopoOp = CType(pPolygon, ITopologicalOperator2)
            ' Clearing IsKnownSimple makes Simplify run in full, which sets ring orientation and
            ' removes self-intersections before the geometry is stored.
            pTopoOp.IsKnownSimple = False
            pTopoOp.Simplify()

            ' Start editing
            Dim iArcNum As Integer
            ' The arc count is taken against the layer's existing features before the edit
            ' operation opens, and it is passed only to the polyline conversion.
            iArcNum = GeoHelper.CountFeatures(pPolygon, pFC, pSpatRef, _gc_ArcNum)

            ' bOperationOpen tracks whether the edit operation is open, so the Catch block aborts
            ' it only if StartOperation succeeded and StopOperation has not yet run.
            m_Editor.StartOperation()
            bOperationOpen = True
            Dim AddOverWrite As Boolean

            AddOverWrite = SettingsAccessor.Settings.AddressOver

            If pp_feattype Then
                ' The runner records the changed screen area in pInvalidArea, which is redrawn
                ' once the operation has been stopped.
                bComplete = MapSession.GenFunRunner.ET_AddPolygonRun(pFLay, pPolygon, iPriority, pInvalidArea, CType(MapSession.MxApplication, AppRef))

            Else
                bComplete = MapSession.GenFunRunner.ET_PolygonAsPolylineRun(pFLay, pPolygon, pInvalidArea, iArcNum, bCreateAtt, lineAction, AddOverWrite, CType(MapSession.MxApplication, AppRef))
            End If

            m_Editor.StopOperation(_resCH_StringCreatePolygon)
            bOperationOpen = False
            ' Refreshes the layer's table so the new feature shows without a manual reload.
            TableRefresher.ET_RefreshTable(pFLay)

            ' Update the Invalid Areas created
            pInvalidArea.Display = m_Editor.Display
            ' Redraws the changed area in every screen cache so both the feature and any selection
            ' appear.
            pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)

            Return bComplete

        Catch ex As System.Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & " - " & Err.Description & vbNewLine & _
               " - Error Source: " & Err.Source & ResourceStrings.GetString(37527) & etar_count)
            If bOperationOpen Then
                m_Editor.AbortOperation()
            End If
            Return False
        Finally

            ' COM references taken from the document are released whether the method succeeds or
            ' fails.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            ' Release all relevant objects
            editlayers = Nothing
            pFLay = Nothing
            pGeoData = Nothing
            pSpatRef = Nothing
            pFC = Nothing
            pInvalidArea = Nothing
            pSegment = Nothing
            pSegColl = Nothing
            pPolyCurve = Nothing

        End Try

    End Function


End Class
End Namespace
