' Provides an ArcMap editing tool. The user drags a rectangle, and the tool runs the shared
' GenFunRunner's polygon-intersection routine on the current edit layer's features inside it.
' OnCreate stores the application hook and subscribes to the editor's start and stop events, which
' set the flag that Enabled returns. OnClick caches the focus map's view and display and
' subscribes to its draw events. OnMouseDown does the work inside one edit operation: it tracks
' the rectangle, projects it into the layer's spatial reference, counts the features, runs the
' routine, redraws and refreshes the attribute table, and aborts the operation if anything throws.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

Imports GenFunRuntime
Imports Support

Namespace EvdaTo
    ''' <summary>
    ''' The class is COM-visible so ArcMap can create the tool by its ProgId, and the three GUID
    ''' constants below fix its class, interface and events identities, so changing any of them
    ''' registers it as a different component.
    ''' </summary>
    <ComClass(ETCleanOverlaps.ClassId, ETCleanOverlaps.InterfaceId, ETCleanOverlaps.EventsId), _
    ProgId("RenveTia10.ETCleanOverlaps")> _
    Public NotInheritable Class ETCleanOverlaps
        Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
        Public Const ClassId As String = "dd1980ce-553f-4e17-a66d-9d6469fe2a4b"
        Public Const InterfaceId As String = "f05806b7-b251-4a9d-883d-b7d05a0b9eae"
        Public Const EventsId As String = "cdbea229-6f78-40c3-95bc-17fd31439aee"
#End Region

#Region "COM Registration Function(s)"
        ''' <summary>
        ''' Runs when the assembly is registered for COM and adds the class to ArcMap's commands
        ''' category so ArcMap lists it as a command.
        ''' </summary>
        <ComVisible(False), ComRegisterFunction()> _
        Public Shared Sub RegisterFunction(ByVal registerType As Type)
            ArcGISCategoryRegistration(registerType)
        End Sub

        <ComUnregisterFunction(), ComVisible(False)> _
        Public Shared Sub UnregisterFunction(ByVal registerType As Type)
            ArcGISCategoryUnregistration(registerType)
        End Sub

#Region "ArcGIS Component Category Registrar generated code"
        ''' <summary>
        ''' Builds the key by inserting the class GUID into the format string from resource 1, and
        ''' registration and unregistration must build the identical key for the entry to be removed
        ''' again.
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

#Region "Class Members"
        ''' <summary>
        ''' Set in OnCreate; OnMouseDown declares a local with the same name and works with that
        ''' instead.
        ''' </summary>
        Private pEditor As IEditor
        ''' <summary>
        ''' Declared WithEvents so the OnStartEditing and OnStopEditing handlers below are connected
        ''' as soon as OnCreate assigns it.
        ''' </summary>
        Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
        ''' <summary>
        ''' Assigned in OnClick to the focus map, which subscribes AfterDraw; a later click while
        ''' another map has focus moves the subscription to that map.
        ''' </summary>
        Private WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map
        ''' <summary>
        ''' Backing flag for Enabled, recomputed each time editing starts or stops and False until
        ''' the first of those events.
        ''' </summary>
        Private m_IsEnabled As Boolean
        ''' <summary>
        ''' Compared in AfterDraw with resource string 94; on a match the view is refreshed once and
        ''' the value moves to resource string 101.
        ''' </summary>
        Private strStatus As String
        ''' <summary>
        ''' The view, display transformation and screen display below are all taken from the focus
        ''' map by OnClick.
        ''' </summary>
        Private idoc As IActiveView 'To activate the arcmap program
        Private pDT As IDisplayTransformation
        Private m_pScreenDisplay As IScreenDisplay

        ''' <summary>
        ''' Last pointer position in screen pixels, updated on each mouse move.
        ''' </summary>
        Private m_iX As Integer
        Private m_iY As Integer

        ''' <summary>
        ''' Set True in OnMouseDown before the rubber-band rectangle is tracked and back to False
        ''' once TrackNew returns.
        ''' </summary>
        Private isGetDisplay As Boolean
#End Region

        ''' <summary>
        ''' Captions and texts load first, while help, bitmap and cursor setup sits in a Try whose
        ''' failure is ignored, so a missing image resource leaves the tool without its icon or
        ''' cursor instead of failing construction.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            m_category = ResourceStrings.GetString(71)
            m_caption = ResourceStrings.GetString(11508)
            m_message = ResourceStrings.GetString(33715)
            m_toolTip = ResourceStrings.GetString(33715)
            m_name = ResourceStrings.GetString(33895)
            Try
                m_helpID = 1019
                m_helpFile = MapSession.HelpFilePath
                m_bitmap = ImageResources.clean_overlaps1
                ' The cursor resource is a byte array, so it is wrapped in a memory stream for the
                ' Cursor constructor.
                Dim icur As New System.IO.MemoryStream(ImageResources.Select_Rect_ET)
                m_cursor = New System.Windows.Forms.Cursor(icur)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Only an IMxApplication hook is stored in the shared MapSession and used to fetch the
        ''' editor, another hook disables the tool, and a Nothing hook changes nothing.
        ''' </summary>
        Public Overrides Sub OnCreate(ByVal hook As Object)
            Try
                If Not hook Is Nothing Then
                    If TypeOf hook Is IMxApplication Then
                        MapSession.MxApplication = CType(hook, IMxApplication)
                        pEditor = EditorAccess.ETGetMyEditor()
                        ' Casting to the Editor coclass assigns the WithEvents field, and that
                        ' assignment is what subscribes the start and stop editing handlers.
                        m_pEditorEvents = CType(pEditor, ESRI.ArcGIS.Editor.Editor)
                        ' m_IsEnabled is still False here because no editing event could arrive
                        ' before the subscription above.
                        m_enabled = m_IsEnabled
                    Else
                        m_enabled = False
                    End If
                End If
            Catch ex As Exception
                Dim Reply As MsgBoxResult
                Reply = MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(71))

            End Try
        End Sub

        ''' <summary>
        ''' ArcMap polls this to decide whether the tool is available; it returns the flag from the
        ''' last editing event, not m_enabled.
        ''' </summary>
        Public Overrides ReadOnly Property Enabled() As Boolean
            Get
                Return m_IsEnabled
            End Get
        End Property

        ''' <summary>
        ''' When editing starts, the tool is enabled according to GeoHelper.ETGetRegistryKey for the
        ''' name in resource 2053, and any error disables it and reports the error number,
        ''' description and source.
        ''' </summary>
        Private Sub CheckIfEditingStarted() Handles m_pEditorEvents.OnStartEditing
            Try
                m_IsEnabled = GeoHelper.ETGetRegistryKey(ResourceStrings.GetString(2053), False, False)
            Catch ex As Exception
                m_IsEnabled = False
                Dim Reply As MsgBoxResult
                Reply = MsgBox(ResourceStrings.GetString(339) + CStr(Err.Number) + ResourceStrings.GetString(352) + Err.Description + ResourceStrings.GetString(357) + Err.Source + ResourceStrings.GetString(4546), MsgBoxStyle.OkOnly)

            End Try
        End Sub
        ''' <summary>
        ''' Re-reads the same value when editing stops, so stopping does not by itself clear the
        ''' flag, and unlike the start handler an error here keeps the previous flag.
        ''' </summary>
        Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
            Try
                m_IsEnabled = GeoHelper.ETGetRegistryKey(ResourceStrings.GetString(2053), False, False)
            Catch ex As Exception
                Dim Reply As MsgBoxResult
                Reply = MsgBox(ResourceStrings.GetString(339) + CStr(Err.Number) + ResourceStrings.GetString(352) + Err.Description + ResourceStrings.GetString(357) + Err.Source + ResourceStrings.GetString(4629), MsgBoxStyle.OkOnly)

            End Try
        End Sub


        ''' <summary>
        ''' Fires after each draw phase of the focus map; the status change makes the extra Refresh
        ''' happen once rather than on every draw that Refresh itself triggers.
        ''' </summary>
        Private Sub m_pActiveViewEvents_AfterDraw(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw

            Try

                If strStatus = ResourceStrings.GetString(94) Then
                    idoc.Refresh()
                    strStatus = ResourceStrings.GetString(101)
                End If
            Catch ex As Exception
                Dim Reply As MsgBoxResult
                Reply = MsgBox(ResourceStrings.GetString(339) + CStr(Err.Number) + ResourceStrings.GetString(352) + Err.Description + ResourceStrings.GetString(357) + Err.Source + ResourceStrings.GetString(4698), MsgBoxStyle.OkOnly)

            End Try

        End Sub

        ''' <summary>
        ''' Runs when the tool is selected and needs MapSession.MxApplication to have been set by
        ''' OnCreate.
        ''' </summary>
        Public Overrides Sub OnClick()
            Dim pApp As IApplication
            Dim pDoc As IMxDocument
            pApp = CType(MapSession.MxApplication, IApplication)
            pDoc = CType(pApp.Document, IMxDocument) 'IMxDocument used to activate active view
            idoc = CType(pDoc.FocusMap, IActiveView)
            pDT = idoc.ScreenDisplay.DisplayTransformation
            m_pActiveViewEvents = CType(pDoc.FocusMap, ESRI.ArcGIS.Carto.Map)
            m_pScreenDisplay = idoc.ScreenDisplay
        End Sub
        Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

        End Sub
        Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

        End Sub
        ''' <summary>
        ''' The rectangle tracked from this press is the only input, and the button, shift and
        ''' coordinate arguments are not read.
        ''' </summary>
        Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
            Dim ETMemory As Long
            Dim blnOK As Boolean
            Dim iSelCount As Integer
            Dim pApp As IApplication
            Dim MxDoc As IMxDocument = Nothing
            Dim mp_Map As IMap = Nothing
            Dim pActiveView As IActiveView
            Dim pEditor As IEditor
            Dim pEditLayers As IEditLayers
            Dim pRubberEnvelope As IRubberBand = New RubberEnvelope
            Dim pEnv As IEnvelope
            Dim pLayer As IFeatureLayer
            Dim pFeatCls As IFeatureClass
            Dim pGeoDS As IGeoDataset
            Dim pSPRef As ISpatialReference
            Dim pInvalidArea As IInvalidArea
            Dim pSFeatCur As IFeatureCursor = Nothing
            Dim pMouseCursor As IMouseCursor
            Dim blnOpStarted As Boolean = False
            ' Managed memory at entry, appended to the error message so a failure report shows the
            ' heap size when the click began.
            ETMemory = GC.GetTotalMemory(False)
            Try
                'modify the CursorTool to perform a select by rectangle in ArcMap by OnMouseDown event handler
                If MapSession.GenFunRunner Is Nothing Then
                    MapSession.GenFunRunner = New TGTEGenFunRunClass
                End If
                pEditor = EditorAccess.ETGetMyEditor()
                isGetDisplay = True
                pEditor = EditorAccess.ETGetMyEditor()

                pApp = CType(MapSession.MxApplication, IApplication)
                MxDoc = CType(pApp.Document, IMxDocument)
                mp_Map = MxDoc.FocusMap
                pActiveView = CType(mp_Map, IActiveView)
                pEditLayers = CType(pEditor, IEditLayers)

                pRubberEnvelope = New RubberEnvelope
                ' TrackNew blocks while the user drags, and a Nothing result ends the click before
                ' any edit operation starts, with the Finally block still releasing objects.
                pEnv = CType(pRubberEnvelope.TrackNew(MxDoc.ActiveView.ScreenDisplay, Nothing), IEnvelope)
                isGetDisplay = False
                If pEnv Is Nothing Then Exit Sub
                ' If no layer is being edited this is Nothing, the next line throws, and the Catch
                ' reports the error.
                pLayer = pEditLayers.CurrentLayer

                pFeatCls = pLayer.FeatureClass
                pGeoDS = CType(pFeatCls, IGeoDataset)

                pSPRef = pGeoDS.SpatialReference
                ' Tagging the envelope with the map's spatial reference before Project lets it be
                ' converted into the feature class's coordinates, so a map in a projected system
                ' over a layer in geographic coordinates gets its corners in degrees.
                pEnv.SpatialReference = mp_Map.SpatialReference
                pEnv.Project(pSPRef)
                ' The count uses the same envelope, spatial reference and resource 266 argument as
                ' the cursor below, and a count of zero skips the edit, redraw and table refresh.
                iSelCount = GeoHelper.CountFeatures(pEnv, pFeatCls, pSPRef, ResourceStrings.GetString(266))
                If iSelCount <= 0 Then
                Else
                    ' The invalid area is filled by the routine with the regions it changes, and
                    ' only those are redrawn across all screen caches afterward.
                    pInvalidArea = New InvalidArea
                    pInvalidArea.Display = pEditor.Display
                    ' The flag lets the Catch abort, and so undo, the operation only when
                    ' StartOperation has succeeded.
                    pEditor.StartOperation()
                    blnOpStarted = True

                    pSFeatCur = GeoHelper.GetFeatureCursor(pEnv, pFeatCls, pSPRef, ResourceStrings.GetString(266), ResourceStrings.GetString(474))
                    pMouseCursor = New MouseCursor
                    pMouseCursor.SetCursor(2)
                    ' The Boolean result is not checked, so the operation is committed under the
                    ' resource 11475 name and the table refreshed whatever the routine returns.
                    blnOK = MapSession.GenFunRunner.ET_IntersectSelectedPolygons(pLayer, iSelCount, pInvalidArea, pEnv, MapSession.MxApplication)
                    pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)
                    pEditor.StopOperation(ResourceStrings.GetString(11475))
                    blnOpStarted = False
                    TableRefresher.ET_RefreshTable(pLayer)
                End If
            Catch ex As Exception
                Dim Reply As MsgBoxResult
                Reply = MsgBox(ResourceStrings.GetString(339) + CStr(Err.Number) + ResourceStrings.GetString(352) + Err.Description + ResourceStrings.GetString(357) + Err.Source + ResourceStrings.GetString(33666) + CStr(ETMemory), MsgBoxStyle.OkOnly)
                If blnOpStarted Then
                    pEditor.AbortOperation()
                End If

            Finally
                ' The document, map and feature cursor are released through MapHelpers, while the
                ' other variables are only set to Nothing.
                MapHelpers.ETReleaseObject(MxDoc)
                MapHelpers.ETReleaseObject(mp_Map)
                MapHelpers.ETReleaseObject(pSFeatCur)
                pEditor = Nothing
                pActiveView = Nothing
                pEnv = Nothing
                pRubberEnvelope = Nothing
                pEditLayers = Nothing
                pLayer = Nothing
                pFeatCls = Nothing
                pSPRef = Nothing
                pInvalidArea = Nothing
                pMouseCursor = Nothing
                pGeoDS = Nothing

            End Try
        End Sub

        Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
            Try

                m_iX = X
                m_iY = Y
            Catch ex As Exception
                Dim Reply As MsgBoxResult
                Reply = MsgBox(ResourceStrings.GetString(339) + CStr(Err.Number) + ResourceStrings.GetString(352) + Err.Description + ResourceStrings.GetString(357) + Err.Source + ResourceStrings.GetString(4808), MsgBoxStyle.OkOnly)

            End Try
        End Sub
        Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        End Sub

    End Class
End Namespace
