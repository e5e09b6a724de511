' An ArcMap editing tool that follows the mouse, snaps the cursor to the editor's snap targets,
' and on a click writes the snapped location into coordinate text boxes on MapSession.MapHandler,
' projected into the spatial reference of the editor's current target layer. OnCreate wires the
' editor, its snap environment and its start/stop editing events, which keep m_EditorEnabled and
' so Enabled up to date. OnClick caches the focus map's active view and display transformation,
' and it must run before any mouse event, because OnMouseMove converts pixels with that
' transformation. OnMouseMove keeps m_currentPoint and its drawn snap agent current, and
' OnMouseDown reads that point rather than its own X and Y. OnMouseUp removes a
' resource-identified item from a named command bar, and Refresh redraws the agent when the
' display repaints.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports Support

Namespace EvdaTo

    ''' <summary>
    ''' The ComClass attribute takes the three GUID constants below as the class, interface and
    ''' events identities, and ProgId gives the name COM clients use to create the tool.
    ''' </summary>
    <ComClass(ETCogoGetXY.ClassId, ETCogoGetXY.InterfaceId, ETCogoGetXY.EventsId), _
     ProgId("RenveTia10.ETCogoGetXY")> _
    Public NotInheritable Class ETCogoGetXY

        Inherits BaseTool
#Region "COM GUIDs"
        ' These  GUIDs provide the COM identity for this class 
        ' and its COM interfaces. If you change them, existing 
        ' clients will no longer be able to access the class.
        Public Const ClassId As String = "71ea9011-3fcd-485f-9d5a-deee88ba8030"
        Public Const InterfaceId As String = "e4eb5839-83f1-40a1-91c4-ae1d227f647d"
        Public Const EventsId As String = "9f9b534b-d2f1-4229-8c5c-bb27b3a89882"
#End Region

#Region "Class Instance Counting"
        '''<summary>
        ''' Keeps track of the class instances that have been instantiated
        ''' for this class. An instance is added in the class constructor.
        '''</summary>
        Private Shared classes As System.Collections.Generic.List(Of System.WeakReference) = New System.Collections.Generic.List(Of System.WeakReference)
#End Region

#Region "COM Registration Function(s)"
        ''' <summary>
        ''' Runs when the assembly is registered for COM and passes the type on so ArcMap can find
        ''' the tool.
        ''' </summary>
        <ComRegisterFunction(), ComVisibleAttribute(False)> _
        Public Shared Sub RegisterFunction(ByVal registerType As Type)
            ' Required for ArcGIS Component Category Registrar support
            Call ETCogoGetXY_Reg(registerType)
        End Sub

        <ComUnregisterFunction(), ComVisibleAttribute(False)> _
        Public Shared Sub UnregisterFunction(ByVal registerType As Type)
            ' Required for ArcGIS Component Category Registrar support
            Call ETCogoGetXY_Unreg(registerType)
        End Sub

#Region "ArcGIS Component Category Registrar generated code"
        ''' <summary>
        ''' Formats resource string 1 with the class GUID and registers the result under the
        ''' MxCommands component category, which is how ArcMap lists the tool among its commands.
        ''' </summary>
        Private Shared Sub ETCogoGetXY_Reg(ByVal o As Type)
            Dim s As String = String.Format(ResourceStrings.ResolveResString(1), o.GUID)
            MxCommands.Register(s)
        End Sub

        ''' <summary>
        ''' Mirrors registration: the same formatted key is removed from the MxCommands category.
        ''' </summary>
        Private Shared Sub ETCogoGetXY_Unreg(ByVal o As Type)
            Dim s As String = String.Format(ResourceStrings.ResolveResString(1), o.GUID)
            MxCommands.Unregister(s)
        End Sub

#End Region
#End Region

#Region "class level objects"
        ''' <summary>
        ''' Editor extension got in OnCreate; used to draw the snap agent and, cast to IEditLayers,
        ''' to find the target layer on a click.
        ''' </summary>
        Private m_editor As IEditor
        ''' <summary>
        ''' Result of GeoHelper.GetEditState, recomputed on every start and stop of editing and
        ''' returned by Enabled.
        ''' </summary>
        Private m_EditorEnabled As Boolean
        Private m_activeView As IActiveView
        ''' <summary>
        ''' Captured in OnClick; turns mouse pixel coordinates into map coordinates in OnMouseMove.
        ''' </summary>
        Private m_displayTransform As IDisplayTransformation
        ''' <summary>
        ''' Feedback that Refresh redraws only when it is not Nothing.
        ''' </summary>
        Private m_rbf As INewLineFeedback
        Private m_screenDisplay As IScreenDisplay
        ''' <summary>
        ''' Compared against resource 94 in AfterDraw to decide whether one extra refresh is due.
        ''' </summary>
        Private m_refreshState As String
        ''' <summary>
        ''' True once an agent has been drawn, so the next move must first erase it; OnClick resets
        ''' it so the first move after activation erases nothing.
        ''' </summary>
        Private m_trackingTheFeedback As Boolean
        Private m_trackingMouseX As Integer
        Private m_trackingMouseY As Integer
        Private m_lastPointClicked As IPoint
        ''' <summary>
        ''' Last snapped map point: drawn by OnMouseMove and Refresh, and read by OnMouseDown as the
        ''' clicked location.
        ''' </summary>
        Private m_currentPoint As IPoint
        ''' <summary>
        ''' The editor itself viewed as its snap environment, so snapping follows the editor's snap
        ''' settings.
        ''' </summary>
        Private m_SnapEnv As ISnapEnvironment
        Private m_Point As IPoint
        Private m_PointTracked As Boolean
#End Region

#Region "Variable Declaration for EventHandler of IEditorEvents Events"
        ''' <summary>
        ''' WithEvents lets the Handles clauses on the start and stop editing handlers fire once
        ''' OnCreate assigns the editor here.
        ''' </summary>
        Dim WithEvents m_pEditorEvents As Editor
#End Region

#Region "Variable Declaration for EventHandler of IActiveViewEvents Events"
        ''' <summary>
        ''' WithEvents field for the focus map; AfterDraw is only received after OnClick assigns it.
        ''' </summary>
        Dim WithEvents m_pActiveViewEvents As Map
#End Region

        Public Sub New()
            MyBase.New()
            ' The list is Shared across all instances, so adds are locked; a weak reference
            ' records the instance without keeping it alive.
            System.Threading.Monitor.Enter(classes)
            Try
                classes.Add(New System.WeakReference(Me))
            Finally
                System.Threading.Monitor.Exit(classes)
            End Try

            ' Caption, message, tooltip and name all come from resource strings, so the tool's
            ' text follows the loaded resources.
            MyBase.m_category = ResourceStrings.ResolveResString(71) 'localizable text 
            MyBase.m_caption = ResourceStrings.ResolveResString(5095) 'localizable text 
            MyBase.m_message = ResourceStrings.ResolveResString(5120) 'localizable text 
            MyBase.m_toolTip = ResourceStrings.ResolveResString(5120) 'localizable text
            MyBase.m_name = ResourceStrings.ResolveResString(5181) 'unique id, non-localizable

            MyBase.m_helpID = 1015
            MyBase.m_helpFile = MapSession.HelpFilePath

            MyBase.m_bitmap = ImageResources.cogoSetStartPoint_1

            ' The cursor is built from embedded image bytes; if that fails a message is shown and
            ' construction still completes without setting m_cursor.
            Try
                Dim stream As New System.IO.MemoryStream(ImageResources.CROSS02)
                MyBase.m_cursor = New System.Windows.Forms.Cursor(stream)
            Catch exc As Exception
                Dim returnValue As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.ResolveResString(5210), MsgBoxStyle.OkOnly)
            End Try
        End Sub

        ''' <summary>
        ''' Does nothing when hook is Nothing; outside ArcMap (hook not IMxApplication) the tool is
        ''' disabled.
        ''' </summary>
        Public Overloads Overrides Sub OnCreate(ByVal hook As Object)
            Try
                If Not hook Is Nothing Then
                    If TypeOf hook Is IMxApplication Then
                        m_EditorEnabled = GeoHelper.GetEditState(ResourceStrings.ResolveResString(4537))
                        MapSession.MxApplication = CType(hook, IMxApplication)
                        m_editor = EditorAccess.GetEditor()
                        ' Assigning the WithEvents field is what subscribes RefreshEditState and
                        ' UpdateEditState.
                        m_pEditorEvents = CType(m_editor, Editor)
                        MyBase.m_enabled = m_EditorEnabled
                        ' Gives Refresh and the first erase step a point to draw before the mouse
                        ' has moved.
                        m_currentPoint = New PointClass
                        m_SnapEnv = CType(m_editor, ISnapEnvironment)
                    Else
                        MyBase.m_enabled = False
                    End If
                End If
            Catch exc As Exception
                Dim returnValue As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.ResolveResString(71))
            End Try
        End Sub

        ''' <summary>
        ''' Availability follows m_EditorEnabled, which the editing events refresh, rather than the
        ''' m_enabled value set in OnCreate.
        ''' </summary>
        Public Overrides ReadOnly Property Enabled() As Boolean
            Get
                Return m_EditorEnabled
            End Get
        End Property

        ''' <summary>
        ''' Starting an edit session recomputes the edit state with the same call used in OnCreate.
        ''' </summary>
        Private Sub RefreshEditState() Handles m_pEditorEvents.OnStartEditing
            Try
                m_EditorEnabled = GeoHelper.GetEditState(ResourceStrings.ResolveResString(4537))
            Catch exc As Exception
                MsgBox(ResourceStrings.ResolveResString(339) & CStr(Err.Number) & ResourceStrings.ResolveResString(352) & Err.Description & ResourceStrings.ResolveResString(357) & Err.Source & ResourceStrings.ResolveResString(4629), MsgBoxStyle.OkOnly)
            End Try
        End Sub

        ''' <summary>
        ''' Stopping an edit session recomputes it the same way, so Enabled tracks both transitions.
        ''' </summary>
        Private Sub UpdateEditState() Handles m_pEditorEvents.OnStopEditing
            Try
                m_EditorEnabled = GeoHelper.GetEditState(ResourceStrings.ResolveResString(4537))
            Catch exc As Exception
                MsgBox(ResourceStrings.ResolveResString(339) & CStr(Err.Number) & ResourceStrings.ResolveResString(352) & Err.Description & ResourceStrings.ResolveResString(357) & Err.Source & ResourceStrings.ResolveResString(4629), MsgBoxStyle.OkOnly)
            End Try
        End Sub

        ''' <summary>
        ''' Handles AfterDraw of the focus map subscribed in OnClick and runs after every drawing
        ''' phase.
        ''' </summary>
        Private Sub ActiveView_AfterDraw(ByVal display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
            Try
                ' Refresh causes another draw. m_refreshState is moved off the value of resource 94,
                ' so the next AfterDraw does not refresh again.
                If (m_refreshState = ResourceStrings.ResolveResString(94)) Then
                    m_activeView.Refresh()
                    m_refreshState = ResourceStrings.ResolveResString(101)
                End If
            Catch exc As Exception
                Dim returnValue As MsgBoxResult = MsgBox(ResourceStrings.ResolveResString(339) & CStr(Err.Number) & ResourceStrings.ResolveResString(352) & Err.Description & ResourceStrings.ResolveResString(357) & Err.Source & ResourceStrings.ResolveResString(4698), MsgBoxStyle.OkOnly)
            End Try
        End Sub

        ''' <summary>
        ''' Activation step: caches the focus map as the active view, with its display
        ''' transformation and screen display, and subscribes to its events.
        ''' </summary>
        Public Overloads Overrides Sub OnClick()
            Dim m_application As IApplication
            Dim pMxDocument As IMxDocument

            m_application = MapSession.MxApplication
            pMxDocument = m_application.Document
            ' The focus map also serves as the active view, so screen coordinates map into it.
            m_activeView = pMxDocument.FocusMap
            m_displayTransform = m_activeView.ScreenDisplay.DisplayTransformation
            m_pActiveViewEvents = pMxDocument.FocusMap
            m_screenDisplay = m_activeView.ScreenDisplay
            m_trackingTheFeedback = False

            m_pActiveViewEvents = pMxDocument.FocusMap
            m_screenDisplay = m_activeView.ScreenDisplay
        End Sub

        ''' <summary>
        ''' Returning True tells the framework the right-click is handled, so no default context
        ''' menu is shown.
        ''' </summary>
        Public Overloads Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
            OnContextMenu = True
        End Function

        Public Overloads Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

        End Sub

        Public Overloads Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

        End Sub

        ''' <summary>
        ''' InvertAgent draws by inverting pixels, so drawing the same point twice erases it; each
        ''' move erases the old agent, then snaps and draws the new one.
        ''' </summary>
        Public Overloads Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
            Try

                m_trackingMouseX = X
                m_trackingMouseY = Y
                If (m_trackingTheFeedback = True) Then
                    ' Must run before m_currentPoint is replaced, since the erase has to hit
                    ' exactly where the agent was drawn.
                    m_editor.InvertAgent(m_currentPoint, 0)
                End If
                ' Example: first move after OnClick finds the flag False and only draws at point
                ' A; the next move erases at A, then draws at the new point B.
                m_trackingTheFeedback = True
                m_currentPoint = m_displayTransform.ToMapPoint(X, Y)
                ' SnapPoint moves m_currentPoint in place onto a snap target within tolerance, so
                ' the agent and a later click use the snapped location.
                Dim test As Boolean = m_SnapEnv.SnapPoint(m_currentPoint)
                m_editor.InvertAgent(m_currentPoint, 0)
            Catch exc As Exception
                Dim returnValue As MsgBoxResult = MsgBox(ResourceStrings.ResolveResString(339) & CStr(Err.Number) & ResourceStrings.ResolveResString(352) & Err.Description & ResourceStrings.ResolveResString(357) & Err.Source & ResourceStrings.ResolveResString(443), MsgBoxStyle.OkOnly)
            End Try
        End Sub

        ''' <summary>
        ''' Uses the snapped point from the last mouse move, not X and Y; leaves silently when the
        ''' editor has no current layer.
        ''' </summary>
        Public Overloads Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
            Try
                Dim objApplication As IApplication
                Dim pMxDoc As IMxDocument

                m_PointTracked = True

                objApplication = MapSession.MxApplication
                pMxDoc = objApplication.Document
                Dim map_Focus As IMap
                map_Focus = pMxDoc.FocusMap
                Dim objSpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
                Dim objSpatialReferenceTarget As ESRI.ArcGIS.Geometry.ISpatialReference
                objSpatialReference = map_Focus.SpatialReference

                Dim pEdit As IEditLayers
                ' The editor also implements IEditLayers, whose CurrentLayer is the edit target
                ' layer.
                pEdit = m_editor

                Dim objLineLayer As IFeatureLayer
                objLineLayer = pEdit.CurrentLayer

                Dim objGeoData As IGeoDataset
                If objLineLayer Is Nothing Then Exit Sub
                objGeoData = objLineLayer
                objSpatialReferenceTarget = objGeoData.SpatialReference
                Dim objPoint As IPoint
                ' objPoint is a copy of m_currentPoint, so the Project call below leaves the
                ' tracked point in map coordinates.
                objPoint = CType(CType(m_currentPoint, IClone).Clone(), IPoint)
                ' Stamping the point with the map's spatial reference gives Project its source;
                ' Project then converts the coordinates into the layer's reference.
                objPoint.SpatialReference = objSpatialReference
                objPoint.Project(objSpatialReferenceTarget)

                Dim intDecimalPos As Integer
                ' Coordinates are only written when the MapHandler form exists; otherwise the
                ' projected point is discarded.
                If Not (MapSession.MapHandler Is Nothing) Then
                    ' Precision comes from TxtLPrec when numeric, else 2: X 512345.6789 with "3"
                    ' gives 512,345.679, with "abc" 512,345.68, grouping per regional settings.
                    If IsNumeric(MapSession.MapHandler.TxtLPrec.Text) Then
                        intDecimalPos = CInt(MapSession.MapHandler.TxtLPrec.Text)
                    Else
                        intDecimalPos = 2
                    End If
                    MapSession.MapHandler.TxtS1.Text = FormatNumber(objPoint.X, intDecimalPos)
                    MapSession.MapHandler.TxtS2.Text = FormatNumber(objPoint.Y, intDecimalPos)
                    ' The add command is enabled only after both coordinate boxes have been
                    ' filled.
                    MapSession.MapHandler.CmdAdd.Enabled = True
                End If

            Catch exc As Exception
                Dim returnValue As MsgBoxResult = MsgBox(ResourceStrings.ResolveResString(339) & CStr(Err.Number) & ResourceStrings.ResolveResString(352) & Err.Description & ResourceStrings.ResolveResString(357) & Err.Source & ResourceStrings.ResolveResString(4765), MsgBoxStyle.OkOnly)
            Finally

            End Try
        End Sub

        ''' <summary>
        ''' Looks up a command bar and an item in it by resource-defined identifiers and deletes
        ''' that item; does nothing if the bar is not found.
        ''' </summary>
        Public Overloads Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
            Dim pCommand As ESRI.ArcGIS.Framework.ICommandBar
            Dim pMXDoc As IDocument

            Dim pID As UID = New UIDClass
            Try
                Dim pCommandItem As ESRI.ArcGIS.Framework.ICommandItem
                Dim objApplication1 As IApplication
                objApplication1 = MapSession.MxApplication
                pMXDoc = objApplication1.Document

                pCommand = pMXDoc.CommandBars.Find(ResourceStrings.ResolveResString(4867), False, False) 'framework command bar
                If pCommand Is Nothing Then
                    Exit Sub
                End If

                pID = New UIDClass
                pID.Value = ResourceStrings.ResolveResString(5046)

                pCommandItem = pCommand.Find(pID, False)
                If Not pCommandItem Is Nothing Then
                    pCommandItem.Delete()
                    ' The bar is refreshed through its ICommandItem view so the deletion shows at
                    ' once.
                    CType(pCommand, ESRI.ArcGIS.Framework.ICommandItem).Refresh()
                End If
            Catch exc As Exception
                Dim returnValue As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.ResolveResString(4959), MsgBoxStyle.OkOnly)
            End Try
        End Sub

        ''' <summary>
        ''' Called when the display repaints; redraws the agent onto the given device context so it
        ''' survives the repaint, and any error is swallowed.
        ''' </summary>
        Public Overloads Overrides Sub Refresh(ByVal hDC As Integer)
            Dim m_application As IApplication
            Dim pMxDocument As IMxDocument
            m_application = MapSession.MxApplication
            pMxDocument = m_application.Document
            Try 'this behavior is best encapsulated in an edit tool 
                m_editor.InvertAgent(m_currentPoint, hDC) 'invert the current point, during mousedrag
                If Not m_rbf Is Nothing Then
                    m_rbf.Refresh(hDC)
                End If
            Catch exc As Exception

            Finally
                ' Runs in Finally so the document reference goes to ETReleaseObject even when
                ' drawing fails.
                MapHelpers.ETReleaseObject(pMxDocument)
            End Try
        End Sub

    End Class

End Namespace
