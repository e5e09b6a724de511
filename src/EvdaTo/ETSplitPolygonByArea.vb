' Provides a map editing tool that splits the polygon under a mouse click along a line computed
' for a required area or percentage. OnCreate ties the tool to the editor and its start/stop
' editing events. OnClick caches the focus map's display objects, hooks its AfterDraw event and
' creates the shared AreaCalcForm. OnMouseDown reads that form's side option, target value and
' precision, finds the single feature under the click on the current edit layer, and hands it to
' the GenFunRunner runtime to compute the cutting line and perform the split inside one edit
' operation. OnMouseMove records the pointer so OnKeyUp can place a numeric dialog, which relies
' on OnClick having run first.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Editor
Imports System.IO
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports System.Runtime.InteropServices
Imports Support


Namespace EvdaTo
<ComClass(ETSplitPolygonByArea.ClassId, ETSplitPolygonByArea.InterfaceId, ETSplitPolygonByArea.EventsId), _
 ProgId("RenveTia10.ETSplitPolygonByArea")> _
Public NotInheritable Class ETSplitPolygonByArea
    Inherits BaseTool
    ''' <summary>
    ''' These three GUIDs identify the COM class, interface and events interface named in the
    ''' ComClass attribute; registered clients find the tool by them, so changing any breaks
    ''' existing registrations.
    ''' </summary>
    Public Const ClassId As String = "ea42ec80-fc41-4f3e-8386-3bdfe3290145"
    Public Const InterfaceId As String = "b1b43d22-779e-464e-9634-9b2448ee3ff1"
    Public Const EventsId As String = "62acc59f-a7f0-428a-a805-0db58e797264"
    Private m_pEditor As IEditor
    ''' <summary>
    ''' Declared WithEvents so that assigning the editor in OnCreate connects the OnStartEditing and
    ''' OnStopEditing handlers below.
    ''' </summary>
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    ''' <summary>
    ''' Assigned the focus map in OnClick, which connects its AfterDraw event to RefreshAfterDraw.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map
    Private m_bEnabled As Boolean
    Private m_sRefreshState As String
    Private m_pActiveView As IActiveView
    Private m_pDisplayTransformation As IDisplayTransformation
    Private m_pScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' Last pointer position in screen pixels, written by OnMouseMove and read by OnKeyUp to place
    ''' the input dialog.
    ''' </summary>
    Private m_iX As Integer
    Private m_iY As Integer
    Private m_bInOperation As Boolean
    ''' <summary>
    ''' Weak references let every created instance be listed without the shared list keeping any of
    ''' them alive; the lock guards concurrent construction.
    ''' </summary>
    Shared AllAddIns As List(Of WeakReference) = New List(Of WeakReference)
    Sub New()
        SyncLock AllAddIns
            AllAddIns.Add(New WeakReference(Me))
        End SyncLock

        MyBase.m_category = ResourceStrings.GetString(71)
        MyBase.m_caption = ResourceStrings.GetString(60133)
        MyBase.m_message = ResourceStrings.GetString(60174)
        MyBase.m_toolTip = ResourceStrings.GetString(60217)
        ' Name and caption come from the same resource string, so the tool shows the same text in
        ' both places.
        MyBase.m_name = ResourceStrings.GetString(60133)
        MyBase.m_helpID = 1050
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.cut_polygon
        ' The cursor is built from embedded image bytes; if loading fails the exception is
        ' swallowed and the base tool's default cursor stays.
        Try
            Dim ms As MemoryStream = New MemoryStream(ImageResources.sel_new1)
            m_cursor = New System.Windows.Forms.Cursor(ms)
        Catch ex As Exception

        End Try
    End Sub

    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        RegistrationHelper(registerType)
    End Sub
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        UnregistrationHelper(registerType)
    End Sub

    Private Shared Sub RegistrationHelper(ByVal registerType As Type)
        ' The registry key is a resource format string filled with the class GUID, so registration
        ' and unregistration produce the same key for the same type.
        Dim regKey As String = System.String.Format(ResourceStrings.GetString(1), registerType.GUID)
        CATIDs.MxCommands.Register(regKey)
    End Sub
    Private Shared Sub UnregistrationHelper(ByVal registerType As Type)
        Dim regKey As String = System.String.Format(ResourceStrings.GetString(1), registerType.GUID)
        CATIDs.MxCommands.Unregister(regKey)
    End Sub


    ''' <summary>
    ''' Enables the tool only when the hook is the map application, an edit session is already
    ''' running and the license check passes; any other hook leaves it disabled.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                Dim ok As Boolean = TypeOf hook Is IMxApplication
                If ok Then
                    MapSession.MxApplication = CType(hook, IMxApplication)
                    m_pEditor = EditorAccess.GetEditor()
                    m_pEditorEvents = CType(m_pEditor, ESRI.ArcGIS.Editor.Editor)
                    ' ok is reused here, so when editing has not started m_bEnabled keeps its
                    ' default False.
                    ok = m_pEditor.EditState = esriEditState.esriStateEditing
                    If ok Then
                        m_bEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(3078))
                    End If
                    MyBase.m_enabled = m_bEnabled
                Else
                    MyBase.m_enabled = False
                End If

            End If
        Catch ex As Exception
            MsgBox(Err.Description, vbOKOnly, ResourceStrings.GetString(71))
        End Try

    End Sub

    ''' <summary>
    ''' Combines the cached license result with a live editing check, so the tool greys out as soon
    ''' as editing stops even before the stop handler runs.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bEnabled AndAlso MapHelpers.IsEditing(m_pEditor)
        End Get
    End Property

    ''' <summary>
    ''' Re-runs the license check whenever an edit session starts; on error the tool is disabled and
    ''' the error number, description and source are shown.
    ''' </summary>
    Private Sub UpdateEnabledState() Handles m_pEditorEvents.OnStartEditing
        Try

            m_bEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(2053), False, False)
        Catch ex As Exception

            m_bEnabled = False
            Dim e As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546))
        End Try
    End Sub
    ''' <summary>
    ''' Re-checks the license when editing stops; Enabled still returns False then because
    ''' MapHelpers.IsEditing is also required.
    ''' </summary>
    Private Sub RefreshEnabledState() Handles m_pEditorEvents.OnStopEditing
        Try

            m_bEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(2053), False, False)
        Catch ex As Exception

            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629))
        End Try
    End Sub
    Private Sub RefreshAfterDraw(ByVal pDisplay As IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            ' The state string is switched after one refresh, so the Refresh call, which triggers
            ' another draw, does not repeat on every AfterDraw.
            If m_sRefreshState = ResourceStrings.GetString(94) Then
                m_pActiveView.Refresh()
                m_sRefreshState = ResourceStrings.GetString(101)
            End If
        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698))
        End Try
    End Sub

    ''' <summary>
    ''' Caches the active view, display transformation and screen display that OnKeyUp later uses,
    ''' and creates the shared input form only if none exists yet.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pAPP As IApplication
        Dim pMXD As IMxDocument
        pAPP = CType(MapSession.MxApplication, IApplication)

        pMXD = pAPP.Document
        m_pActiveView = CType(pMXD.FocusMap, IActiveView)
        m_pDisplayTransformation = m_pActiveView.ScreenDisplay.DisplayTransformation

        m_pActiveViewEvents = CType(pMXD.FocusMap, Map)

        m_pScreenDisplay = m_pActiveView.ScreenDisplay

        If MapSession.CommandHandler Is Nothing Then
            MapSession.CommandHandler = New AreaCalcForm()
        End If

    End Sub


    ''' <summary>
    ''' Only the S key does anything: it opens a modal numeric dialog prefilled with the stored
    ''' Chamfer value.
    ''' </summary>
    Public Overloads Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

        Dim f As NumericInputForm = New NumericInputForm()
        Try

            Dim pENV As IEnvelope
            Dim pPT As IPoint

            ' Converts the last pointer position from OnMouseMove into map coordinates;
            ' m_pDisplayTransformation is set in OnClick, so that must run first.
            pPT = m_pDisplayTransformation.ToMapPoint(m_iX, m_iY)
            pENV = pPT.Envelope
            pENV.Expand(1.1, 1.1, True)

            'If the user presses S, open the dialog to enter the tolerance
            Dim D As Double

            If keyCode = Asc("S") Then
                D = SettingsAccessor.Settings.Chamfer
                D = f.getModalResult(ResourceStrings.GetString(57098), D, ResourceStrings.GetString(6825), False, pENV)
                ' Only a positive entry is stored and saved; zero or a negative result leaves the
                ' saved setting unchanged.
                If D > 0 Then
                    SettingsAccessor.Settings.Chamfer = D
                    SettingsAccessor.Settings.Save()
                End If
            End If



        Catch ex As Exception
            Dim e As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.GetString(106))
        Finally
            ' The dialog is disposed on every path, including when the conversion or the dialog
            ' throws.
            f.Dispose()
        End Try
    End Sub

    Public Overloads Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    ''' <summary>
    ''' Performs one split per click: picks the side from the form, finds the clicked polygon,
    ''' validates the form's values, computes a cutting line and splits the feature in a single
    ''' undoable edit operation.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim lResp As Long
        Dim ok As Boolean
        Dim lextentType As Boolean
        Dim pMXD As ESRI.ArcGIS.ArcMapUI.IMxDocument = Nothing
        Dim pMap As ESRI.ArcGIS.Carto.IMap = Nothing
        Dim pFC As IFeatureClass = Nothing
        Dim pFCur As IFeatureCursor = Nothing
        Dim pInvalidArea As IInvalidArea
        Dim pRuBa2 As IRubberBand
        Dim sLayerName As String = String.Empty

        Dim bAddressOver As Boolean
        Dim dOver As Double, dArea As Double
        Dim pArea As IArea
        Dim pApp As IApplication
        Dim pFea As IFeature
        Dim pSR As ISpatialReference
        Dim pPolygon As IPolygon
        Dim pPoint As IPoint
        Dim side_A As String, side_B As String
        Dim pLn As IPolyline

        Dim pCursor As IMouseCursor
        Dim ok2 As Boolean
        Dim pEnv As IEnvelope
        Dim x2 As Double
        Dim pActiveView As IActiveView
        Dim pEditLayers As IEditLayers
        Dim pEditor As IEditor
        Dim bOpStarted As Boolean = False
        Dim lSet As Integer
        Dim sLayer As IFeatureLayer
        Dim sGeoDataset As IGeoDataset
        Dim sSpatialReference As ISpatialReference
        Try
            ' If the form was closed or never created, a new one is built and the side options are
            ' not read, so sLayerName stays empty for this click.
            If MapSession.CommandHandler Is Nothing Then
                MapSession.CommandHandler = New AreaCalcForm()
                ok2 = False
            Else
                ' The four side options are checked in the order left, right, bottom, top, and the
                ' first checked one picks the resource string passed as the side to the split-line
                ' routine.
                ok = MapSession.CommandHandler.LeftOption.Checked
                If ok Then
                    sLayerName = ResourceStrings.GetString(59641)

                Else
                    ok = MapSession.CommandHandler.RightOption.Checked
                    If ok Then
                        sLayerName = ResourceStrings.GetString(59650)

                    Else
                        ok = MapSession.CommandHandler.BottomOption.Checked
                        If ok Then
                            sLayerName = ResourceStrings.GetString(59661)
                        Else
                            ok = MapSession.CommandHandler.TopOption.Checked
                            If ok Then
                                sLayerName = ResourceStrings.GetString(59668)
                            Else
                                ok2 = False
                            End If
                        End If
                    End If
                End If


                ok = MapSession.CommandHandler.Visible
                If Not ok Then
                    ok2 = False

                End If
            End If
            ' lResp marks how far the method got; its value is appended to any error message, so
            ' an error after the feature lookup reports 5 and one during the split reports 7.
            lResp = 1
            side_A = MapSession.CommandHandler.UnitsCombo.Text
            side_B = MapSession.CommandHandler.UnitsLabel.Text
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If

            pEditor = EditorAccess.GetEditor()
            lResp = 3
            m_bInOperation = True

            pApp = CType(MapSession.MxApplication, IApplication)
            pMXD = CType(pApp.Document, IMxDocument)
            pMap = pMXD.FocusMap
            pSR = pMap.SpatialReference
            x2 = pMXD.SearchTolerance
            pActiveView = CType(pMap, IActiveView)
            pEditLayers = CType(m_pEditor, IEditLayers)
            ' The click is converted to map coordinates and stored on the form along with the
            ' display and document before the form is shown.
            pPoint = pActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            With MapSession.CommandHandler
                .AppDisplay = MapSession.MxApplication.Display
                .MxDocument = pMXD
                .CurrentPoint = pPoint
                .Show()
            End With

            lResp = 4
            pEnv = pPoint.Envelope
            ' With asRatio False the expansion is additive on each side, so with a search
            ' tolerance of 3 the point's empty envelope becomes a 6 by 6 square centred on the
            ' click.
            pEnv.Expand(pMXD.SearchTolerance, pMXD.SearchTolerance, False)
            pEditLayers = CType(m_pEditor, IEditLayers)
            sLayer = pEditLayers.CurrentLayer
            pFC = sLayer.FeatureClass
            sGeoDataset = CType(pFC, IGeoDataset)
            sSpatialReference = sGeoDataset.SpatialReference
            pEnv.SpatialReference = pSR
            ' The envelope is built in the map's spatial reference and projected into the edit
            ' layer's, so the search matches the feature class's own coordinates.
            pEnv.Project(sSpatialReference)
            lSet = GeoHelper.CountFeatures(pEnv, pFC, sSpatialReference, ResourceStrings.GetString(266))
            ' Exactly one feature must lie in the search area; none or several gives a beep and
            ' returns, and the Finally block still releases the objects.
            If lSet <> 1 Then Beep() : Return
            lResp = 5
            pPoint.SpatialReference = pSR
            pPoint.Project(sSpatialReference)
            pInvalidArea = New InvalidAreaClass
            pInvalidArea.Display = m_pEditor.Display
            bAddressOver = SettingsAccessor.Settings.AddressOver
            pFCur = GeoHelper.GetFeatureCursor(pEnv, pFC, sSpatialReference, ResourceStrings.GetString(266), ResourceStrings.GetString(287))
            ' ShapeCopy gives a copy of the geometry, so measuring it does not touch the stored
            ' feature shape.
            pFea = pFCur.NextFeature()
            pPolygon = CType(pFea.ShapeCopy, IPolygon)
            pArea = CType(pPolygon, IArea)
            lResp = 6
            ok = TypeOf sSpatialReference Is IProjectedCoordinateSystem
            If ok Then
                ' The area label gets 4 decimals for projected data and 8 otherwise;
                ' ValidateSplitInput re-reads this text, so it must stay numeric.
                MapSession.CommandHandler.TotalAreaLabel.Text = FormatNumber(pArea.Area, 4)
            Else
                MapSession.CommandHandler.TotalAreaLabel.Text = FormatNumber(pArea.Area, 8)
            End If
            ' On success this fills the split mode, required value and precision that are passed
            ' to the split-line routine.
            ok2 = ValidateSplitInput(lextentType, dOver, dArea)
            lResp = 7
            ok = ok2

            If ok Then
                pCursor = New MouseCursor
                pCursor.SetCursor(2)
                ' The side text from the units combo and label and the chosen side name go to the
                ' runtime; a Nothing result means no line was found and nothing is edited.
                pLn = MapSession.GenFunRunner.ET_FindSplitAreaLine(pPolygon, sLayerName, lextentType, dOver, dArea, side_A, side_B, CType(MapSession.MxApplication, AppRef))
                If Not pLn Is Nothing Then
                    ' The operation starts only once a line exists, and bOpStarted records it so
                    ' the Catch block can abort an open operation instead of leaving a partial
                    ' split.
                    m_pEditor.StartOperation()
                    bOpStarted = True
                    ok = MapSession.GenFunRunner.ET_SplitPolygon2(sLayer, pFea.OID, pLn, pInvalidArea, CType(MapSession.MxApplication, AppRef))
                    ' The invalid area collected by the split is redrawn before the operation is
                    ' closed under its resource-string name, and the layer's table is refreshed
                    ' afterwards.
                    pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)
                    m_pEditor.StopOperation(ResourceStrings.GetString(59675))
                    bOpStarted = False
                    TableRefresher.ET_RefreshTable(sLayer)
                End If
            Else
                ' When validation fails the total area is shown again and the precision box is
                ' reset to a default text that depends on whether the data is projected.
                ok = TypeOf sSpatialReference Is IProjectedCoordinateSystem
                If ok Then
                    MapSession.CommandHandler.TotalAreaLabel.Text = FormatNumber(pArea.Area, 4)
                    MapSession.CommandHandler.PrecisionTextBox.Text = ResourceStrings.GetString(59708)
                Else

                    MapSession.CommandHandler.TotalAreaLabel.Text = FormatNumber(pArea.Area, 8)
                    MapSession.CommandHandler.PrecisionTextBox.Text = ResourceStrings.GetString(59717)
                End If
            End If

        Catch ex As Exception
            If bOpStarted Then m_pEditor.AbortOperation()
            Dim e As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(33666) & lResp)
        Finally
            ' COM references are released on every exit path, including the early return when the
            ' feature count is not one.
            MapHelpers.ETReleaseObject(pMXD)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pFCur)
            pEditor = Nothing
            pActiveView = Nothing
            pEnv = Nothing
            pRuBa2 = Nothing
            pEditLayers = Nothing
            sLayer = Nothing
            pFC = Nothing
            sSpatialReference = Nothing
            pInvalidArea = Nothing
            pCursor = Nothing
            sGeoDataset = Nothing
        End Try
    End Sub


    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try

            ' Only the coordinates are stored; OnKeyUp needs them because key events carry no
            ' pointer position.
            m_iX = X : m_iY = Y
        Catch ex As Exception
            Dim e As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4808))
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub


    ''' <summary>
    ''' Closing and clearing the shared form means the next OnClick or OnMouseDown builds a fresh
    ''' one; returning True always allows deactivation.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        Dim bd As Boolean = (Not (MapSession.CommandHandler Is Nothing))
        If bd Then
            MapSession.CommandHandler.Close()
            MapSession.CommandHandler = Nothing
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns True only when all three form fields are numeric and the required value fits the
    ''' chosen mode; the ByRef outputs are set only on success.
    ''' </summary>
    Private Function ValidateSplitInput(ByRef byArea As Boolean, ByRef requiredValue As Double, ByRef precisionValue As Double) As Boolean

        Dim sFlag As Boolean

        Dim skeyRowExceedMaxStoredSPs As Boolean
        ' Or here evaluates every test, so any one non-numeric field among total area, required
        ' value and precision rejects the input without a message.
        sFlag = (Not IsNumeric(MapSession.CommandHandler.TotalAreaLabel.Text) Or _
            Not IsNumeric(MapSession.CommandHandler.RequiredTextBox.Text) Or _
            Not IsNumeric(MapSession.CommandHandler.PrecisionTextBox.Text))
        If sFlag Then
            Return False
        End If
        sFlag = MapSession.CommandHandler.AreaOption.Checked
        If sFlag Then
            ' In area mode the required area must be below the total: with a total of 500, a
            ' request of 120 passes, while 500 or more shows a message and fails.
            skeyRowExceedMaxStoredSPs = (CDbl(MapSession.CommandHandler.RequiredTextBox.Text) >= CDbl(MapSession.CommandHandler.TotalAreaLabel.Text))
            If skeyRowExceedMaxStoredSPs Then
                Dim lResp As MsgBoxResult = MsgBox(ResourceStrings.GetString(59734))
                Return False
            Else
                ValidateSplitInput = True
                requiredValue = MapSession.CommandHandler.RequiredTextBox.Text
                byArea = True
                precisionValue = MapSession.CommandHandler.PrecisionTextBox.Text
            End If
        Else
            ' In the other mode the value is treated as a percentage that must lie strictly
            ' between 0 and 100, so 25 passes with byArea False and 100 is rejected.
            skeyRowExceedMaxStoredSPs = (MapSession.CommandHandler.RequiredTextBox.Text >= 100)
            If skeyRowExceedMaxStoredSPs Then
                Dim lResp As MsgBoxResult = MsgBox(ResourceStrings.GetString(59882))
                Return False
            Else
                skeyRowExceedMaxStoredSPs = (MapSession.CommandHandler.RequiredTextBox.Text <= 0)
                If skeyRowExceedMaxStoredSPs Then
                    Dim lResp As MsgBoxResult = MsgBox(ResourceStrings.GetString(60030))
                    Return False
                Else
                    ValidateSplitInput = True
                    requiredValue = MapSession.CommandHandler.RequiredTextBox.Text
                    byArea = False
                    precisionValue = MapSession.CommandHandler.PrecisionTextBox.Text
                End If
            End If
        End If
    End Function

End Class
End Namespace
