' ArcMap tool that lets the user drag a rectangle over the layer named in the session's layer text
' box and hands the features inside it, with the session's log file path, to the shared
' GenFunRunner's ET_EnvelopeGraphics routine. The tool is enabled only when that text box names a
' layer that GeoHelper can find and whose license check passes. OnClick caches the focus map's
' active view, display and transformation, and subscribes to the map's AfterDraw event.
' OnMouseDown then does all the work in one pass: it tracks the envelope, projects it, counts and
' fetches the features, and calls the runner. Errors in the handlers are shown in a message box
' built from resource strings plus the error number, description and source.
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
#Region "Class ETEnvelopeGraphics"
''' <summary>
''' Exposed to COM with the fixed GUIDs below and this ProgId so ArcMap can create the tool by name;
''' RegisterFunction writes the class GUID into the command category, so changing ClassId means
''' registering again.
''' </summary>
<ComClass(ETEnvelopeGraphics.ClassId, ETEnvelopeGraphics.InterfaceId, ETEnvelopeGraphics.EventsId)> _
<ProgId("RenveTia10.ETEnvelopeGraphics")> _
Public NotInheritable Class ETEnvelopeGraphics : Inherits BaseTool

#Region "COM GUIDs"
    Public Const ClassId As String = "59868c47-ec6a-402d-a85d-7e8afba9aab4"
    Public Const InterfaceId As String = "d7d5a63b-3a41-4b2d-be5c-a024d87e47d8"
    Public Const EventsId As String = "fa23321c-11b7-4610-8be9-dd42b62fc99a"
#End Region

#Region "Class Instance Declarations"

    '==========================================================================
    '
    'The following properties, variables, etc are required for this command by ArcGIS
    '
    '==========================================================================
    '
    Dim m_BAvailable As Boolean
    ''' <summary>
    ''' Compared in ET_ShowDrawing against resource message 94; while it matches, the next AfterDraw
    ''' refreshes the view and switches the field to message 101.
    ''' </summary>
    Dim m_sDrawShapeTemp As String
    ''' <summary>
    ''' Set in OnClick from the focus map; ET_ShowDrawing calls Refresh on it, so OnClick has to run
    ''' before an AfterDraw can do any work here.
    ''' </summary>
    Dim m_pAV As IActiveView
    ''' <summary>
    ''' WithEvents field: ET_ShowDrawing handles its AfterDraw, and assigning a new map in OnClick
    ''' moves the subscription from the old map to the new one.
    ''' </summary>
    Dim WithEvents m_pActiveViewEvents As Map
    '
    Dim m_pDisplayTrans As IDisplayTransformation
    Dim m_pScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' Overwritten with the pointer position on every OnMouseMove.
    ''' </summary>
    Dim m_lMouseOldX As Integer
    Dim m_lMouseOldY As Integer
    ''' <summary>
    ''' Set True at the start of every OnMouseDown.
    ''' </summary>
    Dim m_bCatchMouseOld As Boolean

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
        MyBase.m_caption = ResourceStrings.ET_Msg102(8117)

        ' Message and tooltip share resource entry 8176; all of the tool's text comes from the
        ' resource table, not literals.
        MyBase.m_message = ResourceStrings.ET_Msg102(8176)
        MyBase.m_toolTip = ResourceStrings.ET_Msg102(8176)
        MyBase.m_name = ResourceStrings.ET_Msg102(8390)

        ' Help context 1056 is looked up in the help file whose path MapSession holds.
        MyBase.m_helpID = 1056

        MyBase.m_helpFile = MapSession.HelpFilePath

        MyBase.m_bitmap = ImageResources.env_g1

        'Load Resources
        Try
            ' The cursor is built from embedded image bytes; any failure is swallowed and m_cursor
            ' is left unset.
            Dim ms As New System.IO.MemoryStream(ImageResources.Select_Rect_ET)
            m_cursor = New System.Windows.Forms.Cursor(ms)
        Catch ex As Exception
            '
        End Try
        '
    End Sub
    '

    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)

        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub
    '
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)

        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

    End Sub
    '
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)

        ' Resource message 1 is a format string whose {0} receives the class GUID. Unregistration
        ' builds the key from the same template, so both always address the same entry.
        Dim regKey As String = String.Format(ResourceStrings.ET_Msg102(1), registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    '
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)

        Dim regKey As String = String.Format(ResourceStrings.ET_Msg102(1), registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub
    '
    '--------------------------------------------------------------------------
    Public Overrides Sub OnCreate(ByVal hook As Object)
        '
        '==========================================================================
        '   Parameter
        '       hook        Host application
        '   Note            This routine is called before any other of the routines
        '
        '==========================================================================
        '
        Try

            ' A null hook leaves m_enabled unchanged. For an ArcMap hook the starting state copies
            ' m_BAvailable, which is False on a new instance until the Enabled getter has run.
            If Not hook Is Nothing Then

                'Map the host application to a Application level global variable
                'This allows the Application to be accessed anywhere in the code
                If TypeOf hook Is IMxApplication Then
                    '
                    MapSession.MxApplication = CType(hook, IMxApplication)
                    '
                    'The command is enabled on startup according to
                    ' the ENABLED function in this module
                    '
                    MyBase.m_enabled = m_BAvailable
                    'Else the hook is not a Application
                    ' this command is incorrectly specified as an ArcGIS Application
                    ' command in MX for DeskTop
                Else
                    '
                    ' Set the m_enabled variable to FALSE
                    ' this essentially disables the command and tells Application to stop
                    ' firing events to this command
                    MyBase.m_enabled = False
                    '
                End If

                'End of Error capture and hook 
                '
            End If


            'End Try of Error capture
            ' 
        Catch ex As Exception
            '
            Select Case MsgBox(Err.Description, MsgBoxStyle.OKOnly, ResourceStrings.ET_Msg102(71))
                '
            End Select

        End Try

        'End of OnCreate() procedure
        '
    End Sub
    '
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            '==========================================================================
            'Parameter
            'Return the status of the command
            'Note
            '
            '==========================================================================
            '  TO USE THE Enabled PROPERTY of a command
            '       The Enabled property is a boolean value (True or False)
            '       If TRUE the button will be available and if FALSE the button
            '       will be greyed out and desabled.
            '
            '==========================================================================

            'Exo on functionality, Editor must ve in edot mode and be in layer

            '

            Dim pLayer As IFeatureLayer
            Dim sLn As String

            ' Enablement depends only on the layer text box. Blank or whitespace-only text
            ' disables the tool, a name that matches no layer disables it, and otherwise the
            ' license check (message 64) decides. The result is cached in m_BAvailable for
            ' OnCreate.
            If Len(Trim(MapSession.Session.axTextBoxLayer.Text)) > 0 Then
                '
                sLn = Trim(MapSession.Session.axTextBoxLayer.Text)
                pLayer = GeoHelper.ETGetLayerByName(sLn)
                '
                If pLayer Is Nothing Then
                    '
                    m_BAvailable = False
                    ' Exit Property returns the getter's implicit value, which has not been
                    ' assigned on this path, so the property reports False.
                    Exit Property
                    '
                End If
                '
                m_BAvailable = GeoHelper.CheckLicense(ResourceStrings.ET_Msg102(64), pLayer)
                '
            Else
                '
                'No selection of layer from any one
                m_BAvailable = False
                '
            End If
            '
            Enabled = m_BAvailable
            '
            '============================================================================
            'End of Enabled property procedure 
            '
        End Get
       

    End Property
    '
    Private Sub ET_ShowDrawing(ByVal pDisplay As IDisplay, ByVal drawPhase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        '
        Dim aryMsg() As String

        Try
            '
            If m_sDrawShapeTemp = ResourceStrings.ET_Msg102(94) Then
                '
                m_pAV.Refresh()
                ' The marker is moved off message 94 right after the Refresh, so the draw that
                ' follows the Refresh does not call Refresh again.
                m_sDrawShapeTemp = ResourceStrings.ET_Msg102(101)
                '
            End If
            '
        Catch
            '
            aryMsg = New String(6) {}
            ' Error text layout: resource text, error number, resource text, description, resource
            ' text, source. The last entry differs per handler (4698 here, 1275 in OnMouseDown,
            ' 4808 in OnMouseMove), which shows which handler failed.
            aryMsg(0) = ResourceStrings.ET_Msg102(339)
            aryMsg(1) = CStr(Err.Number)
            aryMsg(2) = ResourceStrings.ET_Msg102(352)
            aryMsg(3) = Err.Description
            aryMsg(4) = ResourceStrings.ET_Msg102(357)
            aryMsg(5) = Err.Source
            aryMsg(6) = ResourceStrings.ET_Msg102(4698)
            Select Case MsgBox(String.Concat(aryMsg))
                '
            End Select
            '
        End Try
        '
    End Sub
    '
    '--------------------------------------------------------------------------
    Public Overrides Sub OnClick()
        '
        '==========================================================================
        'Parameter
        'Application
        'Note       Keeps the active view, its screen display and transformation
        '
        '==========================================================================

        Dim pApp As IApplication

        Dim pMxDoc As IMxDocument

        ' Relies on OnCreate having stored the ArcMap application in MapSession; this handler has
        ' no Try, so any error propagates to the caller.
        pApp = CType(MapSession.MxApplication, IApplication)
        pMxDoc = CType(pApp.Document, IMxDocument)

        ' The active view, screen display and transformation all come from the focus map at click
        ' time. If the user switches data frames, they stay tied to the old map until the tool is
        ' clicked again.
        m_pAV = CType(pMxDoc.FocusMap, IActiveView)
        m_pDisplayTrans = m_pAV.ScreenDisplay.DisplayTransformation
        ' Assigning the WithEvents field hooks ET_ShowDrawing to this map's AfterDraw and drops
        ' the handler from any map set by an earlier click.
        m_pActiveViewEvents = CType(pMxDoc.FocusMap, Map)
        m_pScreenDisplay = m_pAV.ScreenDisplay
        '

    End Sub
    '
    '--------------------------------------------------------------------------
    '
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

        Dim sHelpTitle As String

        ' Only F2 does anything: it opens help under the title in message 6015. Any exception from
        ' the help call is ignored.
        Try
            '
            If keyCode = Keys.F2 Then

                sHelpTitle = ResourceStrings.ET_Msg102(6015)
                MapSession.ET_ShowHelp(0, sHelpTitle)
                Exit Sub
            End If

        Catch ex As Exception
            '
        End Try
        '
    End Sub
    '

    '--------------------------------------------------------------------------
    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
        '
    End Sub
    '
    '--------------------------------------------------------------------------
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        '
        Dim pMouseCursor As IMouseCursor

        Dim pMxDoc As IMxDocument
        Dim pMap As IMap
        Dim pApp As IApplication
        Dim pAV As IActiveView
        Dim pFeatLayer As IFeatureLayer
        Dim pInvalidArea As IInvalidArea
        Dim pRubberEnv As IRubberBand
        Dim pGeoDataset As IGeoDataset
        Dim pFeatCursor As IFeatureCursor
        Dim pFeatClass As IFeatureClass
        Dim pSpatialReference As ISpatialReference
        Dim pEnvelope As IEnvelope
        Dim pAppRef As AppRef
        Dim lInputCount As Integer
        Dim bHaveSelection As Boolean
        Dim sLayer As String
        Dim sLogFile As String
        Dim bRet As Boolean

        pMxDoc = Nothing
        pMap = Nothing
        pFeatCursor = Nothing

        ' The runner lives in MapSession and is created on first use, so this tool and ETExplode
        ' share one instance.
        Try
            '
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass

            ' Create new instance of the TrackNew Rubberband class
            pRubberEnv = New RubberEnvelope
            '
            m_bCatchMouseOld = True

            'Get ArcMap Document
            pApp = CType(MapSession.MxApplication, IApplication)
            pMxDoc = CType(pApp.Document, IMxDocument)
            pMap = pMxDoc.FocusMap

            pAV = CType(pMap, IActiveView)

            '
            sLayer = Trim(MapSession.Session.axTextBoxLayer.Text)
            ' The log path is passed on as typed, without trimming, unlike the layer name.
            sLogFile = MapSession.Session.axTextBoxLogFile.Text
            '
            pFeatLayer = GeoHelper.ETGetLayerByName(sLayer)
            ' These checks exit quietly, with no message, when the name matches no layer or the
            ' layer has no feature class; the Finally block still runs.
            If pFeatLayer Is Nothing Then Exit Sub
            '
            pFeatClass = pFeatLayer.FeatureClass
            If pFeatClass Is Nothing Then Exit Sub


            ' The feature class's spatial reference is the frame for the count, the cursor query
            ' and the runner.
            pGeoDataset = CType(pFeatClass, IGeoDataset)
            pSpatialReference = pGeoDataset.SpatialReference
            '
            'Create the new Envelope from the Tracked RubberBand
            pEnvelope = pRubberEnv.TrackNew(pAV.ScreenDisplay, Nothing)
            '
            If pEnvelope Is Nothing Then Exit Sub
            ' TrackNew returns the dragged rectangle in map coordinates. Tagging it with the map's
            ' spatial reference and then projecting it into the layer's lets the spatial query
            ' match stored features even when the map and layer differ. A count of zero or less
            ' after this ends the handler.
            pEnvelope.SpatialReference = pMap.SpatialReference
            '
            pEnvelope.Project(pSpatialReference)
            '
            '
            Dim pAreaAfter As IArea
            '
            lInputCount = GeoHelper.CountFeatures(pEnvelope, pFeatClass, pSpatialReference, ResourceStrings.ET_Msg102(266))
            '
            If lInputCount <= 0 Then Exit Sub
            '
            pAreaAfter = CType(pEnvelope, IArea)
            '
            If Button = 1 Then
                ' Reached only after CountFeatures reported at least one feature. A left drag
                ' (button 1) passes False to the runner; any other button passes True, so a right
                ' drag (2) sends True.
                bHaveSelection = False
            Else
                bHaveSelection = True
            End If
            '
            pFeatCursor = GeoHelper.GetFeatureCursor(pEnvelope, pFeatClass, pSpatialReference, ResourceStrings.ET_Msg102(266), ResourceStrings.ET_Msg102(474))
            '
            'ET wait cursor on
            '
            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)
            '
            '=================================================================
            pAppRef = CType(MapSession.MxApplication, AppRef)
            ' The cursor and the count come from the same envelope, class, spatial reference and
            ' message 266. The runner also receives the log path and the application as an AppRef;
            ' its Boolean result is kept in bRet.
            bRet = MapSession.GenFunRunner.ET_EnvelopeGraphics(pFeatCursor, sLogFile, lInputCount, pAppRef, bHaveSelection)
            '
        Catch
            '
            Dim aryMsg(6) As String

            ' Same layout as in ET_ShowDrawing, ending with message 1275.
            aryMsg(0) = ResourceStrings.ET_Msg102(339)
            aryMsg(1) = CStr(Err.Number)
            aryMsg(2) = ResourceStrings.ET_Msg102(352)
            aryMsg(3) = Err.Description
            aryMsg(4) = ResourceStrings.ET_Msg102(357)
            aryMsg(5) = Err.Source
            aryMsg(6) = ResourceStrings.ET_Msg102(1275)

            Select Case MsgBox(String.Concat(aryMsg))

            End Select

            'End Try Error capture
            '
        Finally

            ' Runs on every exit, including the early Exit Sub returns. pMxDoc, pMap and
            ' pFeatCursor were set to Nothing before the Try, so they hold a defined value even
            ' when the Try failed before assigning them.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)

            MapHelpers.ETReleaseObject(pFeatCursor)
            pAV = Nothing
            pEnvelope = Nothing
            pRubberEnv = Nothing
            pFeatLayer = Nothing
            pFeatClass = Nothing
            pSpatialReference = Nothing
            pInvalidArea = Nothing
            pMouseCursor = Nothing
            pGeoDataset = Nothing

            '
        End Try
        '
    End Sub

    '
    '--------------------------------------------------------------------------
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        '
        Try

            ' Only records the position. The rubber band is drawn by TrackNew inside OnMouseDown,
            ' so nothing is drawn here.
            m_lMouseOldX = X
            m_lMouseOldY = Y

        Catch ex As Exception

            Dim aryMsg(6) As String

            aryMsg(0) = ResourceStrings.ET_Msg102(339)
            aryMsg(1) = CStr(Err.Number)
            aryMsg(2) = ResourceStrings.ET_Msg102(352)
            aryMsg(3) = Err.Description
            aryMsg(4) = ResourceStrings.ET_Msg102(357)
            aryMsg(5) = Err.Source
            aryMsg(6) = ResourceStrings.ET_Msg102(4808)

            Select Case MsgBox(String.Concat(aryMsg))
                '
            End Select

        End Try


    End Sub
    '

    '
    '--------------------------------------------------------------------------
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        '
        '==========================================================================
        'Parameter
        '       None
        'Return
        'Note           All necessary processing is completed in OnMouseDown
        '
        '
        '==========================================================================


        '
    End Sub
    '

End Class
#End Region
End Namespace
