' A map editing tool that acts on one polygon feature: the user clicks a feature in the current
' edit layer, and its corners are squared within an angle tolerance. OnCreate and the editor start
' and stop events decide whether the tool is enabled from button permissions. OnClick stores the
' focus map's view, display and transformation, which OnKeyUp and AfterDraw read later, so OnClick
' must run first. OnMouseMove records the cursor position, which OnKeyUp uses to place a numeric
' dialog for changing the tolerance. OnMouseDown checks that exactly one feature was hit, then
' runs the squaring inside one editor operation, which it aborts on error.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI

Imports GenFunRuntime
Imports Support

Namespace EvdaTo
<ComClass(ETSquarePgCorners.ClassId, ETSquarePgCorners.InterfaceId, ETSquarePgCorners.EventsId), _
ProgId("RenveTia10.ETSquarePgCorners")> _
Public NotInheritable Class ETSquarePgCorners : Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool


#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "d7659091-8ca4-4c8c-96b1-5720ce7d6676"
    Public Const InterfaceId As String = "7cca8200-ef48-4046-91d6-c152d84417fc"
    Public Const EventsId As String = "7a918f04-85be-4290-9945-9d9b64c9bd11"
#End Region

#Region "Class Instance Declarations"

    ''' <summary>
    ''' The value the Enabled property returns. It stays False unless editing is active at creation
    ''' or a start or stop editing event grants the permission.
    ''' </summary>
    Private m_enabled As Boolean
    Private m_pEditor As IEditor
    ''' <summary>
    ''' Declared WithEvents so that assigning the editor here hooks the OnStartEditing and
    ''' OnStopEditing handlers below.
    ''' </summary>
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor

    ''' <summary>
    ''' Assigned to the focus map in OnClick. Only from then on does the AfterDraw handler receive
    ''' events.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map

    ''' <summary>
    ''' Compared in AfterDraw. That handler refreshes the view once while it holds "Edit Rotated
    ''' Polygon".
    ''' </summary>
    Dim m_sCurrentStatusBar As String
    Dim m_pActiveView As IActiveView
    Dim m_pDisplayTransformation As IDisplayTransformation
    Dim m_pDisplay As IScreenDisplay
    ''' <summary>
    ''' The last mouse position in screen pixels, written by OnMouseMove and turned into a map point
    ''' in OnKeyUp.
    ''' </summary>
    Dim m_iMouseX As Integer
    Dim m_iMouseY As Integer
    Dim m_bMouseDown As Boolean


#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The tripled braces escape literal braces around the GUID in the format string, so the
        ' key ends in "{" + GUID + "}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region

#Region "Overridden Class Methods"

    ' Class constructor


    Public Sub New()
        MyBase.New()

        MyBase.m_category = "Edit Tools" 'localizable text
        MyBase.m_caption = ImageResources.strSquareParcelCorners
        MyBase.m_message = ImageResources.strSquareParcelCorners
        MyBase.m_toolTip = ImageResources.strSquareParcelCorners
        MyBase.m_name = ImageResources.strETSquarePolygonCorners
        MyBase.m_helpID = 1051
        MyBase.m_helpFile = MapSession.HelpFilePath

        MyBase.m_bitmap = ImageResources.pg_square
        'Create and load the cursor
        Try
            ' If the cursor resource can't be read, the exception is swallowed and the tool keeps
            ' the base class's default cursor.
            Dim ms As System.IO.MemoryStream = New IO.MemoryStream(ImageResources.sel_new1)
            MyBase.m_cursor = New System.Windows.Forms.Cursor(ms)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Occurs when this tool is created
    ''' </summary>
    ''' <param name="hook">Instance of the application.</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            'Disable if it is not ArcMap
            If hook Is Nothing Then
                Return
            End If

            ' Any host that isn't ArcMap disables the tool. A null hook returns before any enabled
            ' flag is set.
            If TypeOf hook Is IMxApplication Then
                MapSession.MxApplication = CType(hook, IMxApplication)
                'Get the Editor Utility Object
                m_pEditor = EditorAccess.GetEditor()
                m_pEditorEvents = CType(m_pEditor, Editor)

                ' The permission is queried only if an edit session is already open. Otherwise
                ' m_enabled stays False until the editor raises OnStartEditing.
                If m_pEditor.EditState = esriEditState.esriStateEditing Then
                    m_enabled = GeoHelper.GetButtonPermissions(gETEditorBar & ";" & "Create Polygon")
                End If
                MyBase.m_enabled = m_enabled
            Else
                MyBase.m_enabled = False

            End If
        Catch ex As Exception
            Dim Msg As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly, "Edit Tools")
        End Try

    End Sub

    ''' <summary>
    ''' Ste the enabled property 
    ''' </summary>
    ''' <value>Is the tool is enabled.</value>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_enabled
        End Get
    End Property

    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing

        Try

            ' The start and stop editing handlers check the "4 Square Corners" permission, while
            ' OnCreate checks a different permission key. On failure the tool is disabled.
            m_enabled = GeoHelper.GetButtonPermissions("4 Square Corners")

        Catch ex As Exception
            m_enabled = False
            MsgBox("Error In Button Permissions." & vbCr _
                    & "Error Number " & Err.Number & vbCr _
                    & "Error Description: " & Err.Description & vbCr _
                    & "Error in Source: " & Err.Source & vbCr _
                     & "Event GetDocumentPermissions", MsgBoxStyle.OkOnly)
        End Try

    End Sub

    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing

        Try

            ' Unlike the start handler, a failure here leaves m_enabled at its previous value.
            m_enabled = GeoHelper.GetButtonPermissions("4 Square Corners")

        Catch ex As Exception
            Dim Msg As MsgBoxResult = MsgBox("Error In Button Permissions." & vbCr _
                    & "Error Number " & Err.Number & vbCr _
                    & "Error Description: " & Err.Description & vbCr _
                    & "Error in Source: " & Err.Source & vbCr _
                     & "Event GetDocumentPermissions", MsgBoxStyle.OkOnly)
        End Try

    End Sub

    ''' An event handler for After Draw. 

    Private Sub m_pActiveViewEvents_AfterDraw(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            With Me
                ' The check runs once per trigger. Switching the string after Refresh stops the
                ' redraw that Refresh causes from refreshing the view again.
                If m_sCurrentStatusBar = "Edit Rotated Polygon" Then
                    m_pActiveView.Refresh()
                    m_sCurrentStatusBar = "Edit Vertices"
                End If
            End With
        Catch ex As Exception
            MsgBox("Error In Button Permissions." & vbCr _
                    & "Error Number " & Err.Number & vbCr _
                    & "Error Description: " & Err.Description & vbCr _
                    & "Error in Source: " & Err.Source & vbCr _
                     & "Event AfterDraw", MsgBoxStyle.OkOnly)
        End Try

    End Sub
    Public Overrides Sub OnClick()
        With Me
            Dim pApplication As IApplication
            Dim pDocument As IMxDocument
            pApplication = CType(MapSession.MxApplication, IApplication)
            pDocument = CType(pApplication.Document, IMxDocument)
            ' These view references are cached for OnKeyUp and AfterDraw. If OnKeyUp runs before
            ' OnClick, m_pDisplayTransformation is Nothing, and the call throws into the Catch.
            m_pActiveView = CType(pDocument.FocusMap, IActiveView)
            m_pDisplayTransformation = m_pActiveView.ScreenDisplay.DisplayTransformation
            m_pActiveViewEvents = CType(pDocument.FocusMap, Map)
            m_pDisplay = m_pActiveView.ScreenDisplay
        End With
    End Sub
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim ModalResult As New NumericInputForm
        Dim pEnv As IEnvelope
        Dim pPoint As IPoint
        Dim dVal As Double
        Try

            ' The last pixel position from OnMouseMove is turned into a map point. The envelope
            ' built around it is handed to the dialog.
            pPoint = m_pDisplayTransformation.ToMapPoint(m_iMouseX, m_iMouseY)
            pEnv = pPoint.Envelope
            pEnv.Expand(1.1, 1.1, True)
            If keyCode = Asc("S") Then
                'Square Tolerance
                dVal = SettingsAccessor.Settings.AngleTolerance
                ' The current tolerance is the dialog's default text. Any result above 45 or at or
                ' below 0 is replaced by 15, so 60 becomes 15 and 30 is kept. This is the same
                ' range OnMouseDown accepts.
                dVal = ModalResult.getModalResult(ImageResources.strBoxMakeRect, CStr(dVal), ImageResources.strPolygonSquareCornerToolMessageNE, False, pEnv)
                'Test for valid input
                If dVal > 45 Or dVal <= 0 Then dVal = 15
                SettingsAccessor.Settings.AngleTolerance = dVal
                SettingsAccessor.Settings.Save()
            End If

        Catch ex As Exception
            Dim Msg As MsgBoxResult = MsgBox(Err.Description & ImageResources.strOnKeyUp, MsgBoxStyle.OkOnly)
        Finally
            ' The dialog is disposed in Finally, so it is released whether or not the key was S
            ' and even after an error.
            ModalResult.Dispose()
        End Try
    End Sub
    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        '   Handles the MouseDown event.

        ' Button constant indicating what button was clicked.
        ' Shift constant indicating the shift key state.
        ' X location of the mouse event
        ' Y location of the mouse event

        Dim pApp As IApplication = Nothing
        Dim pMxDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pFeatLayer As IFeatureLayer = Nothing
        Dim pFClass As IFeatureClass = Nothing
        Dim pFCursor As IFeatureCursor = Nothing
        Dim pEditor As IEditor
        Dim pActiveView As IActiveView
        Dim pEditLayers As IEditLayers
        Dim pEnv As IEnvelope
        Dim pRubberBand As IRubberBand
        Dim pPolyFCSR As ISpatialReference
        Dim pInvalidArea As ESRI.ArcGIS.Geodatabase.IInvalidArea
        Dim pCursor As IMouseCursor
        Dim pGeoDataset As IGeoDataset
        Dim bOperationOpen As Boolean = False

        Try
            ' The shared runner is created on first use and reused by later clicks and by other
            ' commands that check MapSession.
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New TGTEGenFunRun
            pEditor = EditorAccess.GetEditor()

            m_bMouseDown = True


            pApp = CType(MapSession.MxApplication, IApplication)
            pMxDoc = CType(pApp.Document, IMxDocument)
            pMap = pMxDoc.FocusMap
            Dim pSR As ISpatialReference = pMap.SpatialReference

            pActiveView = CType(pMap, IActiveView)
            pEditLayers = CType(m_pEditor, IEditLayers)

            ' Make sure the round tolerance has been set
            Dim dAngleTolerance As Double = SettingsAccessor.Settings.AngleTolerance
            ' The same range OnKeyUp enforces. A stored value outside 0 < t <= 45 stops the click
            ' before any edit operation begins.
            If dAngleTolerance <= 0 Or dAngleTolerance > 45 Then
                Dim Msg As MsgBoxResult = MsgBox(ImageResources.strNullAngle, MsgBoxStyle.OkOnly, "Edit Tools")
                Exit Sub
            End If

            Dim pPoint As IPoint
            pPoint = pActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)

            pEnv = pPoint.Envelope
            ' With asRatio False the search tolerance is added on each side. For a click at (100,
            ' 200) with tolerance 2, the search envelope spans x 98–102 and y 198–202.
            pEnv.Expand(pMxDoc.SearchTolerance, pMxDoc.SearchTolerance, False)

            pEditLayers = CType(m_pEditor, IEditLayers)

            pFeatLayer = pEditLayers.CurrentLayer

            pFClass = pFeatLayer.FeatureClass

            ' Define the projection from the raw data
            pGeoDataset = CType(pFClass, IGeoDataset)
            pPolyFCSR = pGeoDataset.SpatialReference

            ' Project the search extent
            pEnv.SpatialReference = pSR
            ' The envelope is tagged with the map's spatial reference and then projected into the
            ' feature class's. The query then runs in the data's coordinates, even when the map
            ' uses another projection.
            pEnv.Project(pPolyFCSR)

            ' Check the polygon returned to see if it is targeted at a polygon 
            Dim iCanBE_CMP As Integer = GeoHelper.CountFeatures(pEnv, pFClass, pPolyFCSR, ImageResources.strEnforcingPolyline)
            ' Only a single hit continues. Zero or several features beep and exit before
            ' StartOperation, so there is nothing to abort.
            If Not iCanBE_CMP = 1 Then
                Beep()
                Exit Sub
            End If

            ' project the clicked point
            pPoint.SpatialReference = pSR
            pPoint.Project(pPolyFCSR)

            ' Set up an invalid area
            pInvalidArea = New ESRI.ArcGIS.Carto.InvalidArea
            ' The invalid area is tied to the editor's display so that the call below can queue
            ' the regions it changes for redraw.
            pInvalidArea.Display = m_pEditor.Display

            ' Keep the display address when undo is used in this tool
            Dim bAddressOver As Boolean = SettingsAccessor.Settings.AddressOver

            ' Start the Current Edit Operation
            m_pEditor.StartOperation()
            ' The flag marks the span between StartOperation and StopOperation. The Catch aborts
            ' only inside that span, never before the operation opens or after it closes.
            bOperationOpen = True

            ' Create Envelope Feature Cursor to find the clicked polygon or polyline 
            pFCursor = GeoHelper.GetFeatureCursor(pEnv, pFClass, pPolyFCSR, ImageResources.strEnforcingPolyline, "")

            ' Set the cursor
            pCursor = New MouseCursor
            pCursor.SetCursor(2)

            ' Create the polygon
            Dim bOK As Boolean = MapSession.GenFunRunner.ET_SquarePolygonAnglesRun(pFClass, pFCursor, pPoint, pInvalidArea, True, dAngleTolerance, CType(MapSession.MxApplication, AppRef))

            ' Every screen cache is invalidated, so both the edited geometry and cached layers
            ' redraw.
            pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)

            m_pEditor.StopOperation(ImageResources.strCMPEditSelected)
            bOperationOpen = False
            ' The attribute table is refreshed only after the operation is stopped, so it shows
            ' the committed edit.
            TableRefresher.ET_RefreshTable(pFeatLayer)

        Catch ex As Exception
            Dim Msg As MsgBoxResult = MsgBox("Error In Button Permissions." & vbCr _
                    & "Error Number " & Err.Number & vbCr _
                    & "Error Description: " & Err.Description & vbCr _
                    & "Error in Source: " & Err.Source & vbCr _
                     & "Event OnMouseDown", MsgBoxStyle.OkOnly)
            ' Aborting rolls back any partial changes the runner made within this operation.
            If bOperationOpen Then m_pEditor.AbortOperation()
            Exit Try
        Finally
            ' The document, map and feature cursor are released explicitly as COM references. The
            ' other locals are only set to Nothing.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pFCursor)
            pEditor = Nothing
            pActiveView = Nothing
            pEnv = Nothing
            pRubberBand = Nothing
            pEditLayers = Nothing
            pFeatLayer = Nothing
            pFClass = Nothing
            pPolyFCSR = Nothing
            pInvalidArea = Nothing
            pCursor = Nothing
            pGeoDataset = Nothing
        End Try
    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Try
            ' Only the position is stored. No drawing happens on mouse move.
            m_iMouseX = X
            m_iMouseY = Y
        Catch ex As Exception
            Dim Msg As MsgBoxResult = MsgBox("Error In Button Permissions." & vbCr _
                    & "Error Number " & Err.Number & vbCr _
                    & "Error Description: " & Err.Description & vbCr _
                    & "Error in Source: " & Err.Source & vbCr _
                     & "Event OnMouseMove", MsgBoxStyle.OkOnly)
        End Try

    End Sub
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub
#End Region

End Class
End Namespace
