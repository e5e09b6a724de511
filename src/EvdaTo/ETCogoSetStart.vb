' Provides an ArcMap editing tool that picks the start point of a COGO traverse from a click on
' the map. OnCreate stores the application in MapSession, takes the editor and its snapping
' environment, and ties enablement to a feature check that reruns whenever editing starts or
' stops. OnClick caches the focus map's view and display transformation, and OnMouseMove needs
' that cache to snap and redraw the agent point under the cursor. OnMouseDown projects the last
' snapped point into the current edit layer's spatial reference, writes it into the MapHandler
' form and rebuilds the traverse when the grid holds rows.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Microsoft.VisualBasic
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports Support

Namespace EvdaTo
''' <summary>
''' The three GUIDs below fix the COM identity under which ArcMap registers and finds the tool, so
''' changing them turns it into a different command.
''' </summary>
<ComClass(ETCogoSetStart.ClassId, ETCogoSetStart.InterfaceId, ETCogoSetStart.EventsId)> _
<ProgId("RenveTia10.ETCogoSetStart")> _
Public NotInheritable Class ETCogoSetStart
    Inherits BaseTool

    Public Const ClassId As String = "5bf3f0c6-64be-4079-9a13-abcee32eed1a"
    Public Const InterfaceId As String = "fbdfb283-c32b-47aa-92dc-0b2f1e881240"
    Public Const EventsId As String = "f0b263b1-775c-4a72-a68a-4d5b478866a3"

    Private m_pEditor As IEditor
    Private m_bEnabled As Boolean
    Private m_pActiveView As IActiveView
    Private m_pDisplayTrans As IDisplayTransformation
    Private m_pScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' Compared with resource strings in the AfterDraw handler to decide whether one extra refresh
    ''' is due.
    ''' </summary>
    Private m_sDragState As String
    Private m_bMouseDown As Boolean
    Private m_lastX, m_lastY As Integer
    Private m_pFromPoint, m_pToPoint As IPoint
    Private m_pSnapEnv As ISnapEnvironment
    ''' <summary>
    ''' Last snapped map point, shared by OnMouseMove for drawing, OnMouseDown for the coordinates
    ''' and Refresh for repainting.
    ''' </summary>
    Private m_pAgentPoint As IPoint
    ''' <summary>
    ''' True while an agent is on screen, so the next move first inverts it again to erase it before
    ''' drawing the new one.
    ''' </summary>
    Private m_bAgentDrawn As Boolean

    ''' <summary>
    ''' Assigning these WithEvents fields attaches the Handles methods below, so the AfterDraw
    ''' handler only fires after OnClick has set the map.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor
    Private WithEvents m_pActiveViewEvents As Map

    Public Sub New()
        Dim cursorMemoryStream As IO.MemoryStream
        Dim ex As Exception

        MyBase.m_category = ResourceStrings.GetString(71)
        MyBase.m_caption = ResourceStrings.GetString(5095)
        MyBase.m_message = ResourceStrings.GetString(5120)
        MyBase.m_toolTip = ResourceStrings.GetString(5120)
        MyBase.m_name = ResourceStrings.GetString(5181)
        MyBase.m_helpID = 1015
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.cogoSetStartPoint_1
        Try
            ' The cursor is built from embedded image bytes; if that fails, a message is shown and
            ' construction carries on without the custom cursor.
            cursorMemoryStream = New IO.MemoryStream(ImageResources.CROSS02)
            m_cursor = New System.Windows.Forms.Cursor(cursorMemoryStream)
        Catch ex
            MsgBox(Err.Description & ResourceStrings.GetString(5210))
        End Try
    End Sub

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

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The registry key is a resource format string filled with the class GUID, so registration
        ' and unregistration address the same key.
        Dim key As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(key)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim key As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(key)
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' A Nothing hook changes nothing, while any hook that is not an ArcMap application
            ' disables the tool.
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    ' The tool is only enabled when the required feature can be found
                    m_bEnabled = GeoHelper.CheckFeatureExists(ResourceStrings.GetString(4537))
                    ' Later handlers read the application back from MapSession, so this must be
                    ' set before the tool is clicked.
                    MapSession.MxApplication = CType(hook, IMxApplication)

                    m_pEditor = EditorAccess.GetEditor()

                    ' Assigning the editor here subscribes UpdateEnabledState and
                    ' UpdateEnabledStateAlt to the start and stop editing events.
                    m_pEditorEvents = CType(m_pEditor, Editor)

                    MyBase.m_enabled = m_bEnabled

                    ' Gives Refresh and the first mouse move an existing point object before any
                    ' snapping has happened.
                    m_pAgentPoint = New PointClass
                    m_pSnapEnv = CType(m_pEditor, ISnapEnvironment)   ' Dynamic snapping to the edit features.
                Else
                    MyBase.m_enabled = False
                End If
            End If
        Catch ex As Exception
            MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try
    End Sub

    ''' <summary>
    ''' Reads m_bEnabled, which the editing events keep current, rather than the base flag that is
    ''' set only once in OnCreate.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bEnabled
        End Get
    End Property

    ''' <summary>
    ''' Enablement is rechecked when editing starts so the tool follows whether the required feature
    ''' is present in the current session.
    ''' </summary>
    Private Sub UpdateEnabledState() Handles m_pEditorEvents.OnStartEditing
        Try
            m_bEnabled = GeoHelper.CheckFeatureExists(ResourceStrings.GetString(4537))
        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629))
        End Try
    End Sub

    Private Sub UpdateEnabledStateAlt() Handles m_pEditorEvents.OnStopEditing
        Try
            m_bEnabled = GeoHelper.CheckFeatureExists(ResourceStrings.GetString(4537))
        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629))
        End Try
    End Sub

    Private Sub m_pActiveViewEvents_AfterDraw(ByVal display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            ' The state is switched to a second value after one refresh because that refresh
            ' redraws the map and raises AfterDraw again, which would otherwise repeat without
            ' end.
            If m_sDragState = ResourceStrings.GetString(94) Then    ' Finished the dragging
                m_pActiveView.Refresh()
                m_sDragState = ResourceStrings.GetString(101)
            End If
        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698))
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Dim mxDocument As IApplication = CType(MapSession.MxApplication, IApplication)
        Dim document As IMxDocument = CType(mxDocument.Document, IMxDocument)
        ' OnClick must run before mouse moves, since OnMouseMove converts coordinates through the
        ' display transformation cached here.
        m_pActiveView = CType(document.FocusMap, IActiveView)
        m_pDisplayTrans = m_pActiveView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = CType(document.FocusMap, Map)
        m_pScreenDisplay = m_pActiveView.ScreenDisplay
        ' Cleared so that the first move after activation does not invert a stale agent and leave
        ' a mark on screen.
        m_bAgentDrawn = False
        m_pActiveViewEvents = CType(document.FocusMap, Map)
        m_pScreenDisplay = m_pActiveView.ScreenDisplay
    End Sub


    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        ' Returning True tells ArcMap the tool handled the right click, so no default context menu
        ' appears.
        Return True
    End Function

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim ex As Exception

        Try
            ' Record most recent X,Y positions of mouse
            m_lastX = CInt(X)
            m_lastY = CInt(Y)
            ' Erase the previous snap agent before drawing it at the new location
            If m_bAgentDrawn = True Then m_pEditor.InvertAgent(m_pAgentPoint, 0)
            m_bAgentDrawn = True
            ' Converts the pixel position to map units, replacing the previous agent point object.
            m_pAgentPoint = m_pDisplayTrans.ToMapPoint(X, Y)
            ' Moves the point in place onto a nearby edit feature according to the editor's snap
            ' settings, so the drawn agent and the later start point are both snapped.
            m_pSnapEnv.SnapPoint(m_pAgentPoint)
            m_pEditor.InvertAgent(m_pAgentPoint, 0)
        Catch ex
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(443))
        End Try
    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            m_bMouseDown = True

            Dim mxDocument As IApplication = CType(MapSession.MxApplication, IApplication)
            Dim mxDoc As IMxDocument = CType(mxDocument.Document, IMxDocument)
            Dim m_pMap As IMap = mxDoc.FocusMap
            Dim startSR As ISpatialReference = m_pMap.SpatialReference
            Dim editLayer As IEditLayers = CType(m_pEditor, IEditLayers)
            Dim pCurrLayer As IFeatureLayer = editLayer.CurrentLayer
            ' With no current edit layer there is no target spatial reference, so the form is left
            ' unchanged.
            If pCurrLayer Is Nothing Then Exit Sub
            Dim pGeoDataset As IGeoDataset
            pGeoDataset = CType(pCurrLayer, IGeoDataset)

            Dim newSR As ISpatialReference
            newSR = pGeoDataset.SpatialReference
            Dim pPoint As IPoint

            ' Project the snapped point into the spatial reference of the current edit layer
            pPoint = CType(CType(m_pAgentPoint, IClone).Clone(), IPoint)
            ' The clone is tagged with the map's reference so Project converts from map to layer
            ' coordinates, and m_pAgentPoint stays in map units for the next InvertAgent.
            pPoint.SpatialReference = startSR
            pPoint.Project(newSR)
            If Not MapSession.MapHandler Is Nothing Then
                Dim ent As Integer
                ' The precision box sets the decimal places, for example "3" formats 1234.5678 as
                ' 1,234.568 depending on regional grouping, while a non-numeric entry falls back
                ' to 2 decimals.
                If IsNumeric(MapSession.MapHandler.TxtLPrec.Text) = True Then
                    ent = CInt((MapSession.MapHandler.TxtLPrec.Text))
                Else
                    ent = 2
                End If
                ' Both the current and start labels receive the same projected point, since a
                ' click defines where the traverse begins.
                MapSession.MapHandler.LabXCur.Text = FormatNumber(pPoint.X, ent)
                MapSession.MapHandler.LabYCur.Text = FormatNumber(pPoint.Y, ent)
                MapSession.MapHandler.LabXStart.Text = FormatNumber(pPoint.X, ent)
                MapSession.MapHandler.LabYStart.Text = FormatNumber(pPoint.Y, ent)
                MapSession.MapHandler.chkLockStartSE.Enabled = True
                ' The traverse is rebuilt only when courses already exist in the grid, so it is
                ' redrawn from the new start.
                If MapSession.MapHandler.PFlexGrid.RowCount > 0 Then
                    Dim g As IGeometry = MapSession.MapHandler.createTraverse(True, False)
                End If
            End If
        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4765))
        Finally
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim commandBar As ICommandBar
        Dim document As IDocument
        Dim uid As UID = New UIDClass

        Try
            Dim addIn As ICommandItem
            Dim mxApplication As IApplication = CType(MapSession.MxApplication, IApplication)
            document = mxApplication.Document
            ' Looks up a command bar by its resource name, and if that bar is not found the mouse
            ' up does nothing.
            commandBar = CType(document.CommandBars.Find(ResourceStrings.GetString(4867), False, False), ICommandBar)
            Dim itemUid As UID
            If commandBar Is Nothing Then Exit Sub
            itemUid = New UIDClass
            itemUid.Value = ResourceStrings.GetString(5859)
            ' When the item identified by the resource UID is on the bar, it is deleted and the
            ' bar is refreshed so the removal shows at once.
            addIn = commandBar.Find(itemUid, False)
            If Not addIn Is Nothing Then
                addIn.Delete()
                CType(commandBar, ICommandItem).Refresh()
            End If
        Catch
            MsgBox(Err.Description & ResourceStrings.GetString(4959))
        End Try
    End Sub

    Public Overrides Sub Refresh(ByVal hDC As Integer)
        Dim mxDocument As IApplication = CType(MapSession.MxApplication, IApplication)
        Dim mxDoc As IMxDocument = CType(mxDocument.Document, IMxDocument)
        Try
            ' Draws the agent on the device context ArcMap passes in while repainting, and any
            ' failure is ignored so repainting continues.
            m_pEditor.InvertAgent(m_pAgentPoint, hDC)
        Catch ex As Exception
        Finally
            ' Releases the document reference taken above, whether or not drawing succeeded.
            Call MapHelpers.ETReleaseObject(CObj(mxDoc))
        End Try
    End Sub
End Class ' ETCogoSetStart
End Namespace ' EvdaTo
