' An ArcMap editing tool that lets the user click a feature in the current edit layer, type a
' distance, and hand the split to the shared GenFunRuntime runner. OnCreate binds the tool to the
' application and editor, and the editor event handlers keep the tool's own enabled flag tied to
' whether a configured layer is present in the map. OnClick caches the focus map's active view,
' display transformation and screen display, and subscribes to its draw events. OnMouseMove stores
' the pointer position in XX and YY, and OnKeyUp converts that position through the transformation
' cached by OnClick, so OnClick must run before a key is released. OnMouseDown does the editing
' work inside a single edit operation, which it aborts if anything throws.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports System.Windows.Forms
Imports System.Drawing
Imports Support

Namespace EvdaTo

    ''' <summary>
    ''' Tool that splits a line feature at a distance entered by the user.
    ''' </summary>
    <ComClass(ETSplitDistance.ClassId, ETSplitDistance.InterfaceId, ETSplitDistance.EventsId)>
    <ProgId("RenveTia10.ETSplitDistance")>
    Public NotInheritable Class ETSplitDistance
        Inherits BaseTool

#Region "COM GUIDs"
        ''' <summary>
        ''' The ComClass attribute takes these three GUIDs; changing any of them gives the tool a
        ''' new COM identity, so earlier registrations no longer match it.
        ''' </summary>
        Public Const ClassId As String = "1255a78d-1a7f-4921-88c6-083b69ba34e0"
        Public Const InterfaceId As String = "9d34d623-c9cd-4edd-9d92-560e705ef5a8"
        Public Const EventsId As String = "cc670f15-9573-4c79-8309-2d7e00a0624a"
#End Region

        ''' <summary>
        ''' Set in OnCreate and used by OnMouseDown for the edit layers, the edit operation and the
        ''' display; it stays Nothing if OnCreate never received an IMxApplication hook.
        ''' </summary>
        Private mEditor As IEditor
        ''' <summary>
        ''' Declared WithEvents so that task changes and feature creation in the editor re-evaluate
        ''' m_enabled.
        ''' </summary>
        Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
        ''' <summary>
        ''' Assigned in OnClick, so AfterDraw is only handled after the tool has been clicked at
        ''' least once.
        ''' </summary>
        Private WithEvents m_pActiveViewEvents As Map
        ''' <summary>
        ''' This is the flag the Enabled property returns. OnCreate copies it into MyBase.m_enabled,
        ''' but the event handlers update only this field.
        ''' </summary>
        Private m_enabled As Boolean
        ''' <summary>
        ''' When it equals ET_KeyStateRefresh, the next AfterDraw refreshes the cached view and
        ''' resets it to ET_KeyStateNone.
        ''' </summary>
        Private m_sKeyState As String
        Private dargtMapDocAD As IActiveView
        Private dargtTrans As IDisplayTransformation
        Private m_sScreenDisplay As IScreenDisplay
        ''' <summary>
        ''' XX and YY hold the last pointer position in screen pixels, written by OnMouseMove and
        ''' read by OnKeyUp.
        ''' </summary>
        Private XX As Integer
        Private YY As Integer
        Private m_pbRubberband As Boolean

        <ComVisible(False)>
        <System.Runtime.InteropServices.ComRegisterFunction()>
        Public Shared Sub RegisterFunction(ByVal registerType As [Type])
            ' Required for ArcGIS Component Category Registrar support
            ArcGISCategoryRegistration(registerType)
        End Sub

        <ComVisible(False)>
        <System.Runtime.InteropServices.ComUnregisterFunction()>
        Public Shared Sub UnregisterFunction(ByVal registerType As [Type])
            ' Required for ArcGIS Component Category Unregistrar support
            ArcGISCategoryUnregistration(registerType)
        End Sub

        Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As [Type])
            ' The registry key is built from the class GUID with a format string and registered in
            ' the MxCommands category, so ArcMap lists the tool among its commands.
            Dim regKey As String = String.Format(clsStringsR.ET_CLSIDKeyFormat, registerType.GUID)
            MxCommands.Register(regKey)
        End Sub

        Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As [Type])
            Dim regKey As String = String.Format(clsStringsR.ET_CLSIDKeyFormat, registerType.GUID)
            MxCommands.Unregister(regKey)
        End Sub

        Public Sub New()
            MyBase.New()
            MyBase.m_category = clsStringsR.EE_Category ' localizable text 
            MyBase.m_caption = clsStringsR.ET_SplitDistance     ' localizable text
            MyBase.m_message = clsStringsR.ET_SplitDistance_Dexc    ' localizable text
            MyBase.m_toolTip = clsStringsR.ET_SplitDistance_ToolTip        ' localizable text 
            MyBase.m_name = clsStringsR.ET_SplitDistance_Name           ' unique id, non-localizable

            MyBase.m_helpID = 1009
            MyBase.m_helpFile = MapSession.HelpFilePath
            MyBase.m_bitmap = ImageResources.split_distance

            ' The cursor load is wrapped so that a failure only leaves the default cursor instead
            ' of failing construction.
            Try
                Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream(ImageResources.sel_new1)
                MyBase.m_cursor = New System.Windows.Forms.Cursor(ms)
            Catch ex As System.Exception
            End Try
        End Sub

        Public Overrides Sub OnCreate(ByVal hook As Object)
            Try

                ' A Nothing hook leaves both enabled flags at their default of False.
                If Not hook Is Nothing Then
                    If TypeOf hook Is IMxApplication Then
                        MapSession.MxApplication = CType(hook, IMxApplication)
                        Me.mEditor = EditorAccess.GetEditor
                        Me.m_pEditorEvents = CType(mEditor, ESRI.ArcGIS.Editor.Editor)
                        ' The layer check runs only while an edit session is active; otherwise
                        ' m_enabled keeps its previous value, which is False on first creation.
                        If mEditor.EditState = esriEditState.esriStateEditing Then
                            m_enabled = GeoHelper.IsLayerInArcMap(clsStringsR.ET_SplitDistance_Layer)
                        End If
                        MyBase.m_enabled = m_enabled
                    Else
                        MyBase.m_enabled = False
                    End If


                End If
            Catch ex As System.Exception
                Dim result As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly, clsStringsR.EE_Category)
            End Try
        End Sub

        Public Overrides ReadOnly Property Enabled() As Boolean
            Get
                Return Me.m_enabled
            End Get
        End Property

        ''' <summary>
        ''' Runs on every change of the editor's current task; if the layer check throws, the tool
        ''' is disabled and the error is shown.
        ''' </summary>
        Private Sub m_pEditEvents_OnCurrentTaskChanged() Handles m_pEditorEvents.OnCurrentTaskChanged
            Try
                m_enabled = GeoHelper.IsLayerInArcMap(clsStringsR.ET_SplitDistance_Layer)
            Catch ex As System.Exception
                m_enabled = False
                Dim result As MsgBoxResult = MsgBox(clsStringsR.EE_Error_01 & Err.Number & clsStringsR.EE_Error_02 & Err.Description & clsStringsR.EE_Error_03 & Err.Source & clsStringsR.EE_Error_SplitDistance001)
            End Try

        End Sub

        ''' <summary>
        ''' Unlike the task handler, a failure here shows the error but leaves m_enabled at its
        ''' previous value.
        ''' </summary>
        Private Sub m_pEditorEvents_OnCreateFeature() Handles m_pEditorEvents.OnCreateFeature
            Try
                m_enabled = GeoHelper.IsLayerInArcMap(clsStringsR.ET_SplitDistance_Layer)
            Catch ex As System.Exception
                MsgBox(clsStringsR.EE_Error_01 & Err.Number & clsStringsR.EE_Error_02 & Err.Description & clsStringsR.EE_Error_03 & Err.Source & clsStringsR.EE_Error_SplitDistance002)
            End Try
        End Sub

        ''' <summary>
        ''' AfterDraw fires for every draw phase. Resetting the key state right after Refresh stops
        ''' the redraw that Refresh triggers from refreshing again.
        ''' </summary>
        Private Sub m_pActiveViewEvents_AfterDraw(ByVal Display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
            Try
                If m_sKeyState = clsStringsR.ET_KeyStateRefresh Then
                    dargtMapDocAD.Refresh()
                    m_sKeyState = clsStringsR.ET_KeyStateNone
                End If
            Catch ex As System.Exception
                MsgBox(clsStringsR.EE_Error_01 & Err.Number & clsStringsR.EE_Error_02 & Err.Description & clsStringsR.EE_Error_03 & Err.Source & clsStringsR.EE_Error_SplitDistance006)
            End Try
        End Sub

        ''' <summary>
        ''' Caches the view objects that OnKeyUp and AfterDraw depend on; each click replaces them
        ''' with those of the current focus map.
        ''' </summary>
        Public Overrides Sub OnClick()


            Dim pApp As IApplication = CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.IApplication)
            Dim I As IMxDocument = CType(pApp.Document, IMxDocument)
            dargtMapDocAD = CType(I.FocusMap, IActiveView)
            dargtTrans = dargtMapDocAD.ScreenDisplay.DisplayTransformation 'gets the display transformation from the active view’s screen display
            m_pActiveViewEvents = CType(I.FocusMap, Map)

            m_sScreenDisplay = dargtMapDocAD.ScreenDisplay


        End Sub

        Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Turns the last pointer position into a small map envelope and, for the S key, measures
        ''' it with MapHelpers.ETLength. If OnClick has not run yet, the Nothing transformation
        ''' throws and the error message is shown.
        ''' </summary>
        Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
            Dim frmNumeric As NumericInputForm = New NumericInputForm
            Dim pnt As IPoint
            Dim env As IEnvelope

            Try

                pnt = dargtTrans.ToMapPoint(XX, YY)
                env = pnt.Envelope
                ' With asRatio True the width and height are scaled by 1.1 about the envelope's
                ' centre, instead of having a fixed amount added.
                env.Expand(1.1, 1.1, True)

                If keyCode = Keys.S Then
                    Dim dd As Double

                    dd = MapHelpers.ETLength(env)

                End If

            Catch ex As System.Exception
                MsgBox(Err.Description & clsStringsR.EE_Error_SplitDistance003)
            End Try
        End Sub

        Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

        End Sub

        ''' <summary>
        ''' Finds exactly one feature under the click, asks for a split distance, and runs the split
        ''' as one named edit operation, refreshing the display and attribute table afterwards.
        ''' </summary>
        Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
            Dim ptUSerInput As IPoint
            Dim pMapDocDu As IActiveView
            Dim maparea As IEnvelope
            Dim pApp As IApplication
            Dim pDocument2 As IMxDocument = Nothing
            Dim pMap As IMap = Nothing
            Dim pEditor1 As IEditor
            Dim bOpStarted As Boolean = False
            Dim pFeatureLayer As IFeatureLayer
            Dim pEditLayers As IEditLayers
            Dim pFeatureClass As IFeatureClass = Nothing
            Dim pFeatureCursor As IFeatureCursor = Nothing
            Dim pGeoDatasetEdit As IGeoDataset
            Dim pSpatRef As ISpatialReference
            Dim dFound As Integer
            Dim Fuzzy As Double
            Dim xlength As Double
            Dim invarea As ESRI.ArcGIS.Geodatabase.IInvalidArea
            Dim uspace As IRubberBand
            Dim uaddresing As Boolean
            Dim sum As Double
            Dim sform As ValueInputForm
            Dim pFeat As IFeature
            Dim pSpatialReference As ISpatialReference
            Dim pPolyline As IPolyline
            Dim pEnv As IEnvelope
            Dim sgg As Integer
            Dim raz As Boolean
            Dim appMouse As IMouseCursor

            Try

                ' The shared runner is created lazily, once per session, and reused by later
                ' clicks.
                If MapSession.GenFunRunner Is Nothing Then _
                    MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRun

                pEditor1 = EditorAccess.GetEditor
                m_pbRubberband = True


                'Get mapdocument
                pApp = CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.IApplication)
                pDocument2 = CType(pApp.Document, IMxDocument)
                pMap = CType(pDocument2.FocusMap, IMap)
                pSpatialReference = CType(pMap.SpatialReference, ISpatialReference)

                pMapDocDu = CType(pMap, IActiveView)
                pEditLayers = CType(mEditor, IEditLayers)
                ' A Fuzzy setting of zero or less falls back to the cluster tolerance of the
                ' current edit layer's feature class.
                Fuzzy = SettingsAccessor.Settings.Fuzzy
                If Fuzzy <= 0 Then
                    Fuzzy = MapHelpers.ETClusterTolerance(pEditLayers.CurrentLayer.FeatureClass)
                End If

                ptUSerInput = pMapDocDu.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
                maparea = ptUSerInput.Envelope
                ' With asRatio False the tolerance is added to each side. For example, a tolerance
                ' of 0.5 around the point (100, 200) gives the box 99.5–100.5 by 199.5–200.5.
                maparea.Expand(pDocument2.SearchTolerance, pDocument2.SearchTolerance, False)

                pEditLayers = CType(mEditor, IEditLayers)
                pFeatureLayer = CType(pEditLayers.CurrentLayer, IFeatureLayer)
                pFeatureClass = pFeatureLayer.FeatureClass
                pGeoDatasetEdit = CType(pFeatureClass, IGeoDataset)

                pSpatRef = pGeoDatasetEdit.SpatialReference
                ' The box is tagged with the map's spatial reference before it is projected into
                ' the layer's, so the search runs in layer coordinates; the tolerance is converted
                ' at the clicked point to match.
                maparea.SpatialReference = pSpatialReference
                Fuzzy = MapHelpers.ETZToleranceInMapUnits(ptUSerInput, Fuzzy, pSpatRef, pSpatialReference)
                maparea.Project(pSpatRef)

                dFound = GeoHelper.CountFeatures(maparea, pFeatureClass, pSpatRef, "ET_SplitDistance")
                ' Zero or several hits only beep, and the method exits before any edit operation
                ' starts, so nothing needs to be undone.
                If dFound <> 1 Then
                    Beep()
                    Exit Sub
                End If

                pFeatureCursor = GeoHelper.GetFeatureCursor(maparea, pFeatureClass, pSpatRef, "ET_SplitDistance", clsStringsR.ET_WindowFeatures)

                pFeat = pFeatureCursor.NextFeature
                pPolyline = CType(pFeat.ShapeCopy, IPolyline)
                ' Sets the number of decimals shown in the input form: 8 for a geographic map and
                ' 3 for a projected one.
                If TypeOf pSpatialReference Is IGeographicCoordinateSystem Then
                    sgg = 8 ' 8 decimals
                Else
                    sgg = 3 ' 3 decimals
                End If
                xlength = pPolyline.Length

                sform = New ValueInputForm
                ' The form offers the full length and half of it as preset values. For a projected
                ' length of 250.12345 these show as "250.123" and "125.062". The value the form
                ' returns becomes the split distance.
                sum = sform.getModalResult(clsStringsR.ET_SplitDistance, clsStringsR.ET_SplitDistance & " ...", FormatNumber(xlength, sgg), clsStringsR.ET_SplitDistance_dist, FormatNumber(xlength / 2, sgg), clsStringsR.ET_SplitDistance_halfdist, False, maparea)

                ' A distance of zero or less shows a message and exits before the operation
                ' starts.
                If sum <= 0 Then
                    Dim result As MsgBoxResult = MsgBox(clsStringsR.EE_Error_SplitDistance005)
                    Exit Sub
                End If

                ' A fresh cursor is opened for the runner, because the first cursor has already
                ' been advanced by NextFeature.
                pFeatureCursor = GeoHelper.GetFeatureCursor(maparea, pFeatureClass, pSpatRef, "ET_SplitDistance", "SELECTED_FEATURES")

                ' The click point is moved into the layer's coordinates so that it matches the
                ' features the cursor returns.
                ptUSerInput.SpatialReference = pSpatialReference
                ptUSerInput.Project(pSpatRef)
                invarea = New ESRI.ArcGIS.Carto.InvalidArea
                invarea.Display = mEditor.Display
                uaddresing = SettingsAccessor.Settings.AddressOver
                ' bOpStarted records that the operation is open, so the Catch block aborts it and
                ' a failed split leaves no partial edit behind.
                mEditor.StartOperation()
                bOpStarted = True

                appMouse = New MouseCursorClass
                appMouse.SetCursor(2)

                pEnv = Nothing
                ' The runner receives the layer, cursor, click point, tolerance, both spatial
                ' references, the address setting and the distance, and adds what it changes to
                ' invarea.
                raz = MapSession.GenFunRunner.ET_SplitInPoint2(pFeatureLayer, pFeatureCursor, ptUSerInput, invarea, _
                   clsStringsR.ET_SplitDistance_Title, Fuzzy, pSpatRef, pSpatialReference, pEnv, CType(MapSession.MxApplication, AppRef), uaddresing, sum)

                ' Invalidating every screen cache makes the area touched by the split redraw
                ' completely.
                invarea.Invalidate(CShort(ESRI.ArcGIS.Display.esriScreenCache.esriAllScreenCaches))

                ' bOpStarted is cleared only after StopOperation succeeds, so an error in the
                ' table refresh does not abort an operation that is already committed.
                mEditor.StopOperation(clsStringsR.ET_SplitDistance_Operation)
                bOpStarted = False
                TableRefresher.ET_RefreshTable(pFeatureLayer)

            Catch ex As System.Exception
                ' AbortOperation is called only when StartOperation has been reached, because
                ' aborting with no open operation would itself fail.
                If bOpStarted Then mEditor.AbortOperation()
                MsgBox(clsStringsR.EE_Error_01 & Err.Number & clsStringsR.EE_Error_02 & Err.Description & clsStringsR.EE_Error_03 & Err.Source & clsStringsR.EE_Error_SplitDistance004)
            Finally
                ' The document, map and cursor are released as COM objects on every exit path,
                ' including the early exits; the other references are only set to Nothing.
                Call MapHelpers.ETReleaseObject(CObj(pDocument2))
                Call MapHelpers.ETReleaseObject(CObj(pMap))
                Call MapHelpers.ETReleaseObject(CObj(pFeatureCursor))
                pEditor1 = Nothing
                pMapDocDu = Nothing
                maparea = Nothing
                uspace = Nothing
                pEditLayers = Nothing
                pFeatureLayer = Nothing
                pFeatureClass = Nothing
                pSpatRef = Nothing
                invarea = Nothing
                appMouse = Nothing
                pGeoDatasetEdit = Nothing
            End Try

        End Sub

        Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

            Try
                'As the mouse moves get the X and Y Coordinates of the mouse
                XX = X
                ' Only the position is stored here; it is converted to map coordinates later, when
                ' a key is released.
                YY = Y
            Catch ex As System.Exception
                Dim result As MsgBoxResult = MsgBox(clsStringsR.EE_Error_01 & Err.Number & clsStringsR.EE_Error_02 & Err.Description & clsStringsR.EE_Error_03 & Err.Source & clsStringsR.EE_Error_SplitDistance007)
            End Try

        End Sub

        Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        End Sub

    End Class

End Namespace
