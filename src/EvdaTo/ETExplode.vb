' ArcMap editing tool that lets the user drag a rectangle over the editor's current layer and
' passes the features inside it to the shared GenFunRunner's ET_Explode routine within a single
' edit operation. Enablement is a cached flag set by a license check each time an edit session
' starts, through the editor's OnStartEditing event, which OnCreate subscribes to. OnMouseDown
' projects the tracked envelope into the layer's spatial reference, counts and fetches the hits,
' and runs the explode. It then redraws the collected invalid area, closes the operation and
' refreshes the layer's table. A failure after the operation starts aborts it, so no half-finished
' edit is left open.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Editor

Imports Support

Namespace EvdaTo
#Region "Class ETExplode"
''' <summary>
''' COM-visible with fixed GUIDs and this ProgId so ArcMap can create the tool; RegisterFunction
''' writes the class GUID into the command category.
''' </summary>
<ComClass(ETExplode.ClassId, ETExplode.InterfaceId, ETExplode.EventsId), ProgId("RenveTia10.ETExplode")> Public NotInheritable Class ETExplode : Inherits BaseTool
    '
#Region "COM GUIDs"
    Public Const ClassId As String = "6cd5640f-9b81-4b2b-a1db-b7714f626a21"
    Public Const InterfaceId As String = "2a234155-f9a9-4b8f-8b40-d043f5d01c63"
    Public Const EventsId As String = "687343b3-41d2-410f-9739-6498184b87dc"
#End Region

#Region "Class Instance Declarations"
    '
    '=================================================================================
    '   The following properties, variables, etc are required for this
    '   command by ArcGIS
    '= = = = = = = = = = = = = = = = = = = = = = = = = = = = = = = = = = = = = = = =

    Dim m_pEditor As IEditor
    ''' <summary>
    ''' WithEvents field: ET_IsEnabled runs when an edit session starts. It is assigned once, in
    ''' OnCreate.
    ''' </summary>
    WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' Cached enablement flag. It is False on a new instance, set by the license check when editing
    ''' starts, and returned unchanged by Enabled.
    ''' </summary>
    Dim blnExplodeGeometry As Boolean
    '
    '==========================================================================

#End Region
    '
    Public Sub New()
        MyBase.New()

        '
        '---------------------------------------------------------------------
        'Load Variables
        '---------------------------------------------------------------------
        'Modify the following string to name the correct resource string file

        MyBase.m_category = ResourceStrings.ET_Msg102(71)
        MyBase.m_caption = ResourceStrings.ET_Msg102(40934)
        MyBase.m_message = ResourceStrings.ET_Msg102(40934)
        ' The caption and message share entry 40934, and the tooltip uses 40949.
        MyBase.m_toolTip = ResourceStrings.ET_Msg102(40949)
        MyBase.m_name = ResourceStrings.ET_Msg102(41145)

        'See help context Id file from map
        MyBase.m_helpID = 1024

        MyBase.m_helpFile = MapSession.HelpFilePath

        MyBase.m_bitmap = ImageResources.explode1

        'Load Resources
        Try
            ' Same embedded cursor as the envelope tool; a failure to build it is swallowed and
            ' m_cursor is left unset.
            Dim ms As New System.IO.MemoryStream(ImageResources.Select_Rect_ET)
            m_cursor = New System.Windows.Forms.Cursor(ms)
        Catch ex As Exception
            '
        End Try
        '
    End Sub
    '
    <ComRegisterFunction(), ComVisible(False)> Public Shared Sub RegisterFunction(ByVal registerType As Type)

        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub
    '
    <ComUnregisterFunction(), ComVisible(False)> Public Shared Sub UnregisterFunction(ByVal registerType As Type)

        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

    End Sub
    '
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)

        ' Same key template (message 1) that the envelope tool uses, filled with this class's
        ' GUID.
        Dim regKey As String = String.Format(ResourceStrings.ET_Msg102(1), registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    '
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)

        Dim regKey As String = String.Format(ResourceStrings.ET_Msg102(1), registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub
    '
    '==========================================================================
    Public Overrides Sub OnCreate(ByVal hook As Object)
        '
        '==========================================================================
        'Parameter
        'hook       Host application (ArcObject Pointer to ArcGIS)
        'Note       This routine is called before any other of the routines
        '
        '==========================================================================
        '
        Try

            ' Besides storing the application, OnCreate fetches the editor and subscribes to its
            ' events. With a non-ArcMap hook the editor is never obtained, so OnStartEditing never
            ' reaches this tool and it stays disabled.
            If Not hook Is Nothing Then

                'Map the host application to a Application level global variable
                'This allows the Application to be accessed anywhere in the code
                If TypeOf hook Is IMxApplication Then

                    MapSession.MxApplication = CType(hook, IMxApplication)
                    '
                    m_pEditor = EditorAccess.GetEditor()
                    ' Cast to the Editor class so the WithEvents field can receive OnStartEditing.
                    m_pEditorEvents = CType(m_pEditor, ESRI.ArcGIS.Editor.Editor)
                    '
                    MyBase.m_enabled = blnExplodeGeometry
                    '
                Else
                    ' Set the m_enabled variable to FALSE
                    ' this essentially disables the command and tells Application to stop
                    ' firing events to this command
                    MyBase.m_enabled = False
                    '
                End If
                '
            End If
            '
        Catch ex As Exception
            '
            Select Case MsgBox(Err.Description, MsgBoxStyle.OKOnly, ResourceStrings.ET_Msg102(71))
                '
            End Select

        End Try
        '
    End Sub
    '
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            '
            '=============================================================
            'Enable if the Geometry will Explode
            '=============================================================
            '
            Return blnExplodeGeometry
            '
        End Get
        '
    End Property
    '
    '==========================================================================
    Private Sub ET_IsEnabled() Handles m_pEditorEvents.OnStartEditing

        '=============================================================
        'Enable when Edit Task (etixExplodeGeometries) of active application
        '=============================================================
        '
        Try

            ' Runs on every edit session start. If the license check (message 4537) throws, the
            ' Catch forces the flag False, so the tool is greyed out.
            blnExplodeGeometry = GeoHelper.CheckLicense(ResourceStrings.ET_Msg102(4537))
            '
            'End of Error caputre
        Catch
            '
            blnExplodeGeometry = False
            '
            Dim aryMsg(6) As String

            aryMsg(0) = ResourceStrings.ET_Msg102(339)
            aryMsg(1) = CStr(Err.Number)
            aryMsg(2) = ResourceStrings.ET_Msg102(352)
            aryMsg(3) = Err.Description
            aryMsg(4) = ResourceStrings.ET_Msg102(357)
            aryMsg(5) = Err.Source
            aryMsg(6) = ResourceStrings.ET_Msg102(4546)

            Select Case MsgBox(String.Concat(aryMsg))
                '
            End Select
        End Try
        '
    End Sub
    '
    Private Sub m_pActiveViewEvents_SelectionChanged()
        '
        'Monitor the selection changes in the map
        '
        Try
            ' Same license check as ET_IsEnabled, but if it throws, the flag keeps its previous
            ' value instead of being cleared.
            blnExplodeGeometry = GeoHelper.CheckLicense(ResourceStrings.ET_Msg102(4537))

            'End of Error capture
        Catch
            '
            Dim aryMsg(6) As String

            aryMsg(0) = ResourceStrings.ET_Msg102(339)
            aryMsg(1) = CStr(Err.Number)
            aryMsg(2) = ResourceStrings.ET_Msg102(352)
            aryMsg(3) = Err.Description
            aryMsg(4) = ResourceStrings.ET_Msg102(357)
            aryMsg(5) = Err.Source
            aryMsg(6) = ResourceStrings.ET_Msg102(4629)

            Select Case MsgBox(String.Concat(aryMsg))
                '
            End Select
        End Try
        '
    End Sub

    '
    '==========================================================================
    Public Overrides Sub OnClick()
        '
        '==========================================================================
        'Parameter
        'Application
        'Note       All processing is done in OnMouseDown
        '
        '==========================================================================

    End Sub

    '==========================================================================
    '
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        '==========================================================================
        '   Note
        '   The button is returned as integer
        '       LeftButton      1
        ' RightButton      2
        ' MiddleButton     4
        '
        '==========================================================================

        Dim pMxDoc As IMxDocument
        Dim pMap As IMap
        Dim pEditLayers As IEditLayers
        Dim pApp As IApplication

        Dim pFeatCursor As IFeatureCursor
        Dim pFeatLayer As IFeatureLayer
        Dim pInvalidArea As IInvalidArea
        Dim pRubberEnv As IRubberBand
        Dim pGeoDataset As IGeoDataset
        Dim pFeatClass As IFeatureClass
        Dim pSpatialReference As ISpatialReference
        Dim pEnvelope As IEnvelope
        Dim pMouseCursor As IMouseCursor

        Dim o As Boolean
        Dim lInputCount As Integer
        Dim dFSA As Double
        Dim lObjInxLayer As Integer
        Dim blnOpOpen As Boolean

        pMxDoc = Nothing
        pMap = Nothing
        pEditLayers = Nothing
        pFeatCursor = Nothing


        Try

            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass

            ' Works on the editor's current target layer, not the layer text box the envelope tool
            ' reads. If there is no current layer, reading its FeatureClass raises an error that
            ' the Catch below reports.
            pApp = CType(MapSession.MxApplication, IApplication)
            pMxDoc = CType(pApp.Document, IMxDocument)
            pMap = pMxDoc.FocusMap
            pEditLayers = CType(m_pEditor, IEditLayers)
            pFeatLayer = pEditLayers.CurrentLayer
            pFeatClass = pFeatLayer.FeatureClass
            pGeoDataset = CType(pFeatClass, IGeoDataset)
            pSpatialReference = pGeoDataset.SpatialReference
            ' Create new instance of the TrackNew Rubberband class
            pRubberEnv = New RubberEnvelope
            'Get the Rubber Band envelope created with the mouse click
            pEnvelope = pRubberEnv.TrackNew(pMxDoc.ActiveView.ScreenDisplay, Nothing)
            '
            If pEnvelope Is Nothing Then Exit Sub
            ' The rectangle is tagged with the map's spatial reference and projected into the
            ' layer's, so the query runs in the stored features' coordinate system. A zero count
            ' after this ends the handler before any edit is started.
            pEnvelope.SpatialReference = pMap.SpatialReference
            pEnvelope.Project(pSpatialReference)
            '
            lInputCount = GeoHelper.CountFeatures(pEnvelope, pFeatClass, pSpatialReference, ResourceStrings.ET_Msg102(266))
            '
            If lInputCount = 0 Then Exit Sub
            '
            pInvalidArea = New InvalidArea
            ' The invalid area is bound to the editor's display, passed to ET_Explode, and
            ' invalidated for all screen caches after it returns.
            pInvalidArea.Display = m_pEditor.Display
            '
            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)
            dFSA = MapHelpers.ET_GetFSA(pFeatClass)
            lObjInxLayer = MapHelpers.ET_GetFCIndex(dFSA) - 1

            'Get the new writeable featurecursor that will be populated with the 
            'new features that either lie or inside the input envelope that is passed
            pFeatCursor = GeoHelper.GetFeatureCursor(pEnvelope, pFeatClass, pSpatialReference, ResourceStrings.ET_Msg102(266), ResourceStrings.ET_Msg102(474))
            '
            If pFeatCursor Is Nothing Then
                '
                Select Case MsgBox(ResourceStrings.ET_Msg102(5219), MsgBoxStyle.OKOnly)
                    '
                End Select
                ' Exits before StartOperation, so no edit operation is left open on this path.
                Exit Sub
                '
            End If
            '
            m_pEditor.StartOperation()
            ' blnOpOpen marks the span between StartOperation and StopOperation. The Catch uses it
            ' so AbortOperation is called only when an operation is actually open, not for errors
            ' raised earlier in the handler.
            blnOpOpen = True
            ' The runner receives the layer, the cursor over the envelope's features, their count,
            ' the invalid area, the layer's spatial reference and the application; its Boolean
            ' result goes into o.
            o = MapSession.GenFunRunner.ET_Explode(pFeatLayer, pFeatCursor, lInputCount, pInvalidArea, pSpatialReference, MapSession.MxApplication)
            '
            pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)
            ' Every cache is redrawn for the collected areas. The
            ' operation is named with message 40934, the same text as the tool caption, so the
            ' undo entry carries the tool's name.
            m_pEditor.StopOperation(ResourceStrings.ET_Msg102(40934))
            blnOpOpen = False
            '
            Call TableRefresher.ET_RefreshTable(pFeatLayer)
            '
        Catch
            '
            Dim aryMsg(6) As String

            ' Same error layout as the other handlers, ending with message 5339.
            aryMsg(0) = ResourceStrings.ET_Msg102(339)
            aryMsg(1) = CStr(Err.Number)
            aryMsg(2) = ResourceStrings.ET_Msg102(352)
            aryMsg(3) = Err.Description
            aryMsg(4) = ResourceStrings.ET_Msg102(357)
            aryMsg(5) = Err.Source
            aryMsg(6) = ResourceStrings.ET_Msg102(5339)

            ' Aborting discards whatever was written since StartOperation, so a failed explode
            ' leaves no partial edit on the undo stack.
            If blnOpOpen Then m_pEditor.AbortOperation()

            Select Case MsgBox(String.Concat(aryMsg))

            End Select

            'End Try Error capture
            '
        Finally

            ' Runs on every exit path, including the early returns after an empty envelope, a zero
            ' count or a missing cursor.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pEditLayers)
            MapHelpers.ETReleaseObject(pFeatCursor)
            pFeatLayer = Nothing
            pInvalidArea = Nothing
            pMouseCursor = Nothing

            pFeatClass = Nothing
            pGeoDataset = Nothing
            pSpatialReference = Nothing
            pEnvelope = Nothing
            '
        End Try
        '
    End Sub
    '
    '==========================================================================
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        '
    End Sub
    '
    '==========================================================================
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        '
    End Sub
    '
    '==========================================================================
End Class
#End Region
End Namespace
