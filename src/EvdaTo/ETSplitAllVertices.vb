' An ArcMap editing tool that splits a feature at a clicked point. A click on the current edit
' layer finds the one feature near the click and passes it, with the projected point and a search
' tolerance, to GenFunRunner.ET_SplitInPoint2 inside a single editor operation. Whether the tool
' is enabled comes from a system setting that is read when the tool is created, when editing
' starts and when the edit task changes. OnClick must run before OnKeyUp, because it caches the
' view and display transformation that OnKeyUp uses. OnKeyUp also uses the cursor position that
' OnMouseMove stores.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Editor
Imports GenFunRuntime
Imports Support

Namespace EvdaTo
    ''' <summary>
    ''' The three GUID constants below become the COM class, interface and events identifiers, and
    ''' the ProgId names the class for COM clients.
    ''' </summary>
    <ComClass(ETSplitAllVertices.ClassId, ETSplitAllVertices.InterfaceId, ETSplitAllVertices.EventsId)> _
    <ProgId("RenveTia10.ETSplitAllVertices")> _
    Public NotInheritable Class ETSplitAllVertices
        Inherits BaseTool
        REM - 2 - Click the break tool on the geometry. 

        Public Const ClassId As String = "b393528a-5211-45df-bc49-df57d4a4d5ef"
        Public Const InterfaceId As String = "e75a5f68-dc5b-435b-8a6b-acdc3e3a2a5d"
        Public Const EventsId As String = "09dea67f-0430-4b01-b920-1f738439d047"

        ''' <summary>
        ''' The editor fetched in OnCreate. OnMouseDown uses this field for edit layers and for
        ''' starting, stopping and aborting operations.
        ''' </summary>
        Dim m_Editor As IEditor
        ''' <summary>
        ''' The same editor object as m_Editor, held WithEvents so the Handles clauses below receive
        ''' OnStartEditing and OnCurrentTaskChanged.
        ''' </summary>
        Private WithEvents m_pEditorEvents As Editor
        ''' <summary>
        ''' Assigned to the focus map in OnClick, and only from then on does AfterDraw reach
        ''' m_pActiveViewEvents_AfterDraw.
        ''' </summary>
        Private WithEvents m_pActiveViewEvents As Map

        ''' <summary>
        ''' Captions, category, message, tooltip and name are looked up by numeric resource id. The
        ''' cursor is built from embedded image bytes through a MemoryStream; if that fails, the
        ''' exception is swallowed and this constructor leaves m_cursor unassigned.
        ''' </summary>
        Public Sub New()
            MyBase.m_category = ResourceStrings.GetLangStr(71)
            MyBase.m_caption = ResourceStrings.GetLangStr(18888)
            MyBase.m_message = ResourceStrings.GetLangStr(54412)
            MyBase.m_toolTip = ResourceStrings.GetLangStr(54457)
            MyBase.m_name = ResourceStrings.GetLangStr(54881)

            MyBase.m_helpID = 1009
            MyBase.m_helpFile = MapSession.HelpFilePath
            MyBase.m_bitmap = ImageResources.split_all_vertices
            Try
                Dim ms As New System.IO.MemoryStream(ImageResources.sel_new1)
                m_cursor = New System.Windows.Forms.Cursor(ms)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Run by COM registration (for example regasm) with the class type, and delegates to
        ''' Register.
        ''' </summary>
        <ComRegisterFunction(), ComVisible(False)> Public Shared Sub RegisterFunction(ByVal registerType As Type)

            Register(registerType)

        End Sub

        <ComUnregisterFunction(), ComVisible(False)> Public Shared Sub UnregisterFunction(ByVal registerType As Type)

            Unregister(registerType)

        End Sub

        Private Shared Sub Register(ByVal o As Type)

            ' The category key is resource string 1 formatted with the type GUID. Unregister
            ' builds it the same way so that the same entry is removed.
            Dim regKey As String = String.Format(ResourceStrings.GetLangStr(1), o.GUID)

            MxCommands.Register(regKey)

        End Sub

        Private Shared Sub Unregister(ByVal o As Type)

            Dim regKey As String = String.Format(ResourceStrings.GetLangStr(1), o.GUID)

            MxCommands.Unregister(regKey)


        End Sub


        ''' <summary>
        ''' Cached enabled state returned by Enabled. It stays False until a read of the system
        ''' setting succeeds while editing.
        ''' </summary>
        Dim blnEnabled As Boolean
        REM Get current editor and enable the tool
        Public Overrides Sub OnCreate(ByVal hook As Object)
            ' If hook is Nothing, m_enabled is not touched. If the editor is not in the editing
            ' state, the setting is not read and m_enabled takes the current blnEnabled. Any
            ' exception, such as the editor lookup returning Nothing, is shown in a message box.
            Try
                REM Checks to see whether the hook is a valid ArcMap application object.
                If Not hook Is Nothing Then
                    If TypeOf hook Is IMxApplication Then
                        REM Gets the current ArcMap application object.
                        MapSession.MxApplication = CType(hook, IMxApplication)

                        m_Editor = EditorAccess.GetEditor()
                        m_pEditorEvents = CType(m_Editor, Editor)

                        REM Make sure an editor has already been set!
                        If m_Editor.EditState = esriEditState.esriStateEditing Then
                            ' The setting value is assigned straight into the Boolean, so it
                            ' decides whether the tool can be used.
                            blnEnabled = GeoHelper.ETGetSysSetting(ResourceStrings.GetLangStr(3078))
                        End If
                        MyBase.m_enabled = blnEnabled
                    Else
                        MyBase.m_enabled = False
                    End If
                End If
                REM Enable tool only if an editor workspace has already been set
            Catch ex As Exception
                Dim dummyRet As MsgBoxResult = MsgBox(Err.Description, , ResourceStrings.GetLangStr(71))
            End Try
        End Sub

        ''' <summary>
        ''' The framework polls this value. It follows the stored setting, which is re-read only at
        ''' create time, on a task change and in m_pEditorEvents_OnStartEditing.
        ''' </summary>
        Public Overrides ReadOnly Property Enabled() As Boolean
            Get
                Return blnEnabled
            End Get
        End Property

        ''' <summary>
        ''' Re-reads the setting when editing starts. On failure the tool is disabled and the error
        ''' number, description and source are reported.
        ''' </summary>
        Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
            Try
                blnEnabled = GeoHelper.ETGetSysSetting(ResourceStrings.GetLangStr(3078))
            Catch ex As Exception
                blnEnabled = False
                Dim dummyRet As MsgBoxResult = MsgBox(ResourceStrings.GetLangStr(339) & CStr(Err.Number) & ResourceStrings.GetLangStr(352) & Err.Description & ResourceStrings.GetLangStr(357) & Err.Source & ResourceStrings.GetLangStr(4546), , Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Re-reads the setting when the edit task changes. Unlike OnStartEditing, a failure here
        ''' keeps the previous enabled value.
        ''' </summary>
        Private Sub m_pEditorEvents_OnCurrentTaskChanged() Handles m_pEditorEvents.OnCurrentTaskChanged
            Try
                blnEnabled = GeoHelper.ETGetSysSetting(ResourceStrings.GetLangStr(3078))
            Catch ex As Exception
                Dim dummyRet As MsgBoxResult = MsgBox(ResourceStrings.GetLangStr(339) & CStr(Err.Number) & ResourceStrings.GetLangStr(352) & Err.Description & ResourceStrings.GetLangStr(357) & Err.Source & ResourceStrings.GetLangStr(4629), , Nothing)
            End Try
        End Sub
        ''' <summary>
        ''' When m_refreshState equals resource string 94, the view is refreshed once and the state
        ''' moves to resource string 101. Without that change, the redraw started by Refresh would
        ''' fire AfterDraw again and refresh in a loop.
        ''' </summary>
        Private Sub m_pActiveViewEvents_AfterDraw(ByVal pDisplay As ESRI.ArcGIS.Display.IDisplay, ByVal eventPhase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
            Try
                If m_refreshState = ResourceStrings.GetLangStr(94) Then
                    m_pActiveView.Refresh()
                    m_refreshState = ResourceStrings.GetLangStr(101)
                End If

            Catch ex As Exception
                MsgBox(ResourceStrings.GetLangStr(339) & CStr(Err.Number) & ResourceStrings.GetLangStr(352) & Err.Description & ResourceStrings.GetLangStr(357) & Err.Source & ResourceStrings.GetLangStr(4698), , Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' View, transformation and display are cached by OnClick and read by OnKeyUp and the
        ''' AfterDraw handler.
        ''' </summary>
        Private m_pActiveView As IActiveView
        Private m_pDisplayTrans As IDisplayTransformation
        Private m_pScreenDisplay As IScreenDisplay
        ''' <summary>
        ''' Last mouse position in screen pixels, written by OnMouseMove and turned into a map point
        ''' in OnKeyUp.
        ''' </summary>
        Private m_iCurrentX As Integer
        Private m_iCurrentY As Integer

        Private m_bDrawing As Boolean
        Private m_refreshState As String

        REM Get application object
        Public Overrides Sub OnClick()
            REM Get the current application .
            Dim pApplication As IApplication = CType(MapSession.MxApplication, IApplication)
            REM Get the active document.

            Dim pDoc As IMxDocument
            ' The focus map serves three roles: active view, source of the screen display
            ' transformation, and event source for AfterDraw.
            pDoc = CType(pApplication.Document, IMxDocument)
            REM Get the active view.
            m_pActiveView = CType(pDoc.FocusMap, IActiveView)
            REM Get the display transformation
            m_pDisplayTrans = m_pActiveView.ScreenDisplay.DisplayTransformation
            REM Get the current view
            m_pActiveViewEvents = CType(pDoc.FocusMap, Map)
            REM Get the Display
            m_pScreenDisplay = m_pActiveView.ScreenDisplay


        End Sub
        ''' <summary>
        ''' Returning True tells the framework that the tool handled the right click, so ArcMap does
        ''' not show its own context menu.
        ''' </summary>
        Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
            Dim blnF As Boolean = True
            Return blnF
        End Function

        ''' <summary>
        ''' Turns the last stored mouse position into a map point with the transformation cached by
        ''' OnClick. Before OnClick has run, m_pDisplayTrans is Nothing and the exception is
        ''' reported through the message box.
        ''' </summary>
        Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
            REM Exit if escape button is clicked.
            Dim inputForm As New NumericInputForm
            Try
                Dim pEnvelope As IEnvelope

                REM Get the break location (screen coordinate)
                Dim pPoint As IPoint = m_pDisplayTrans.ToMapPoint(m_iCurrentX, m_iCurrentY)

                REM create a small envelope  around the  click point
                pEnvelope = pPoint.Envelope
                pEnvelope.Expand(1.1, 1.1, True)

                Dim dbClickBalancingExtent As Double
                ' Only the S key does anything: it measures the nearest vertex distance inside the
                ' envelope. Every other key falls through with no effect.
                Select Case keyCode
                    REM S key
                    Case Keys.S
                        dbClickBalancingExtent = MapHelpers.ETNearestVertexDistance(pEnvelope)
                End Select
            Catch ex As Exception
                Dim dummyRet As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.GetLangStr(106), , Nothing)
            End Try
        End Sub
        Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
        End Sub
        Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
            REM Setup some variables
            REM the filter is file geodatbase features only.
            Dim blnResult As Boolean
            Dim dbSearchTol As Double
            Dim featureCount As Integer
            Dim pView As IActiveView
            Dim pEditLayers As IEditLayers
            Dim pEditor As IEditor
            Dim bOpStarted As Boolean = False
            Dim pOriEnvelope As IEnvelope
            Dim pFeatureClass As IFeatureClass
            Dim pFeatureCursor As IFeatureCursor
            Dim pFeatureLayer As IFeatureLayer
            Dim pDataset As IGeoDataset
            Dim pSpatialReference As ISpatialReference
            Dim m_pMapForUpdate As IMap
            Dim pMouseCursor As IMouseCursor
            Dim m_pMxDoc As IMxDocument = Nothing
            m_pMapForUpdate = Nothing
            pFeatureClass = Nothing
            pFeatureCursor = Nothing
            Dim pInvalidArea As ESRI.ArcGIS.Geodatabase.IInvalidArea
            Dim pRubberBand As IRubberBand
            Dim bAddressover As Boolean
            Dim pApplication As IApplication
            Dim pMapSpatialReference As ISpatialReference
            Dim pcurrentPoint As IPoint


            Try
                ' The runner is created on first use and then shared through MapSession.
                If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New TGTEGenFunRun
                pEditor = EditorAccess.GetEditor()
                m_bDrawing = True

                pApplication = CType(MapSession.MxApplication, IApplication)
                m_pMxDoc = CType(pApplication.Document, IMxDocument)
                m_pMapForUpdate = m_pMxDoc.FocusMap
                pMapSpatialReference = m_pMapForUpdate.SpatialReference

                pView = CType(m_pMapForUpdate, IActiveView)
                pEditLayers = CType(m_Editor, IEditLayers)

                ' A fuzzy setting of zero or less is replaced by a value derived from the current
                ' layer's feature class.
                dbSearchTol = SettingsAccessor.Settings.Fuzzy
                REM USE MAXX value if fuzzy tolerance setting is 0
                If dbSearchTol <= 0 Then dbSearchTol = MapHelpers.ETGetMaxXValue(pEditLayers.CurrentLayer.FeatureClass)

                pcurrentPoint = pView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)

                pOriEnvelope = pcurrentPoint.Envelope
                ' With asRatio False the growth is additive on each side. For example, a tolerance
                ' of 2 around point (100, 50) gives an envelope from 98 to 102 in X and 48 to 52
                ' in Y.
                pOriEnvelope.Expand(m_pMxDoc.SearchTolerance, m_pMxDoc.SearchTolerance, False)

                pEditLayers = CType(m_Editor, IEditLayers)

                pFeatureLayer = pEditLayers.CurrentLayer

                pFeatureClass = pFeatureLayer.FeatureClass
                pDataset = CType(pFeatureClass, IGeoDataset)
                pSpatialReference = pDataset.SpatialReference

                REM Convert to the user defined coordinate
                pOriEnvelope.SpatialReference = pMapSpatialReference
                ' The tolerance is converted between the feature class and map spatial references
                ' at the clicked point, so it is in the units the split uses.
                dbSearchTol = MapHelpers.ETConvertFuzzyWithDifferentEPSG(pcurrentPoint, dbSearchTol, pSpatialReference, pMapSpatialReference)

                REM Search feature within this tolerance
                pOriEnvelope.Project(pSpatialReference)
                ' The envelope was tagged with the map spatial reference and projected into the
                ' class's reference just above, so the count runs in the class's own coordinates.
                featureCount = GeoHelper.CountFeatures(pOriEnvelope, pFeatureClass, pSpatialReference, ResourceStrings.GetLangStr(266))
                ' Exactly one feature must be hit. With zero or several, the tool beeps and leaves
                ' before any edit operation is open, so there is nothing to abort.
                If featureCount <> 1 Then
                    Beep()
                    m_bDrawing = False
                    Exit Sub
                End If

                REM The search buff map unit must be same with project unit
                pcurrentPoint.SpatialReference = pMapSpatialReference
                ' The click point gets the same map-to-class projection as the envelope, because
                ' the split compares it with class geometry.
                pcurrentPoint.Project(pSpatialReference)

                REM Refresh Canvas Invalid area 
                pInvalidArea = New ESRI.ArcGIS.Carto.InvalidArea
                pInvalidArea.Display = m_Editor.Display

                REM Get address over setting
                bAddressover = SettingsAccessor.Settings.AddressOver
                ' bOpStarted marks an open operation, so the Catch aborts only when StartOperation
                ' has succeeded and StopOperation has not yet run.
                m_Editor.StartOperation()
                bOpStarted = True

                REM Find feature be splitted
                pFeatureCursor = GeoHelper.GetFeatureCursor(pOriEnvelope, pFeatureClass, pSpatialReference, ResourceStrings.GetLangStr(266), ResourceStrings.GetLangStr(287))

                REM Init mouse cursor
                pMouseCursor = New MouseCursor
                pMouseCursor.SetCursor(2)
                ' The split receives the layer, the cursor over the single hit feature, the
                ' projected point, the invalid area to collect redraw regions, the converted
                ' tolerance, both spatial references, the application and the address-over
                ' setting.
                blnResult = MapSession.GenFunRunner.ET_SplitInPoint2(pFeatureLayer, pFeatureCursor, pcurrentPoint, pInvalidArea, ResourceStrings.GetLangStr(54346), dbSearchTol, pSpatialReference, pMapSpatialReference, Nothing, CType(MapSession.MxApplication, AppRef), bAddressover, 0.0)


                REM Restore desire layer delineation 
                pInvalidArea.Invalidate(ESRI.ArcGIS.Display.esriScreenCache.esriAllScreenCaches)
                ' After StopOperation the flag is cleared, so a failure in the table refresh below
                ' does not try to abort an operation that is already closed.
                m_Editor.StopOperation(ResourceStrings.GetLangStr(54369))
                bOpStarted = False
                REM Update attribute table
                TableRefresher.ET_RefreshTable(pFeatureLayer)


            Catch ex As Exception
                If bOpStarted Then m_Editor.AbortOperation()
                Dim dummyRet2 As MsgBoxResult = MsgBox(ResourceStrings.GetLangStr(339) & CStr(Err.Number) & ResourceStrings.GetLangStr(352) & Err.Description & ResourceStrings.GetLangStr(357) & Err.Source & ResourceStrings.GetLangStr(4765), , Nothing)
            Finally
                ' Finally also runs on the early Exit Sub, so the document, map and cursor COM
                ' references are released on every path.
                MapHelpers.ETReleaseObject(CObj(m_pMxDoc))
                MapHelpers.ETReleaseObject(CObj(m_pMapForUpdate))
                MapHelpers.ETReleaseObject(CObj(pFeatureCursor))
                pEditor = Nothing
                pView = Nothing
                pOriEnvelope = Nothing
                pRubberBand = Nothing
                pEditLayers = Nothing
                pFeatureLayer = Nothing
                pFeatureClass = Nothing
                pSpatialReference = Nothing
                pInvalidArea = Nothing
                pMouseCursor = Nothing
                pDataset = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Only stores the position. OnKeyUp later turns it into map coordinates.
        ''' </summary>
        Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
            Try
                m_iCurrentX = X
                m_iCurrentY = Y
            Catch ex As Exception
                Dim dummyRet As MsgBoxResult = MsgBox(ResourceStrings.GetLangStr(339) & CStr(Err.Number) & ResourceStrings.GetLangStr(352) & Err.Description & ResourceStrings.GetLangStr(357) & Err.Source & ResourceStrings.GetLangStr(4808), , Nothing)
            End Try
        End Sub
        Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        End Sub


    End Class

End Namespace
