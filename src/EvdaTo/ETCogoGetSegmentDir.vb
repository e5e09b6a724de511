' Provides an ArcMap editing tool that, on a map click during an edit session, finds the single
' feature of the current edit layer under the pointer. It passes a copy of that feature's shape,
' the clicked point and an angle precision to GeometryHelper.ShowSegmentDirection. The class
' registers itself as a COM command. OnCreate stores the application in MapSession and subscribes
' to the editor's start and stop editing events, which keep the flag behind Enabled current.
' OnClick caches the focus map's display objects and subscribes to its AfterDraw event, and each
' mouse up removes one item from a named command bar.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports System.IO
Imports Support

Namespace EvdaTo
    ''' <summary>
    ''' COM-visible ArcMap tool whose three ComClass GUIDs match the constants below, so the class,
    ''' interface and events identifiers stay fixed across registrations.
    ''' </summary>
    <ProgId("RenveTia10.ETCogoGetSegmentDir")> <ComClass("a6290525-670a-471e-9eaf-1bc19da176ba", "4016b9f9-4450-4b22-b32c-eb585819edae", "ab5a9ef3-712c-42db-92d2-99000d723433")> Public NotInheritable Class ETCogoGetSegmentDir
        Inherits BaseTool

#Region "COM GUIDs"
        Public Const ClassId As String = "a6290525-670a-471e-9eaf-1bc19da176ba"
        Public Const InterfaceId As String = "4016b9f9-4450-4b22-b32c-eb585819edae"
        Public Const EventsId As String = "ab5a9ef3-712c-42db-92d2-99000d723433"
#End Region

#Region "COM Registration Function(s)"
        ''' <summary>
        ''' Runs when the assembly is registered for COM and adds the class to the ArcMap command
        ''' category, so ArcMap can list it as a command.
        ''' </summary>
        <ComRegisterFunction(), ComVisible(False)> _
        Public Shared Sub RegisterFunction(ByVal registerType As Type)
            ' Required for ArcGIS Component Category Registrar support
            ArcGISCategoryRegistration(registerType)
        End Sub

        <ComUnregisterFunction(), ComVisible(False)> _
        Public Shared Sub UnregisterFunction(ByVal registerType As Type)
            ' Required for ArcGIS Component Category Registrar support
            ArcGISCategoryUnregistration(registerType)
        End Sub

#Region "ArcGIS Component Category Registrar generated code"
        Private Shared Sub ArcGISCategoryRegistration(ByVal t As Type)
            ' The registry key is a resource-string format with the class GUID substituted;
            ' registration and unregistration build it the same way, so Unregister removes exactly
            ' the key that Register added.
            Dim key As String = String.Format(ResourceStrings.GetString(1), t.GUID)
            MxCommands.Register(key)
        End Sub

        Private Shared Sub ArcGISCategoryUnregistration(ByVal t As Type)
            Dim key As String = String.Format(ResourceStrings.GetString(1), t.GUID)
            MxCommands.Unregister(key)
        End Sub

#End Region
#End Region

        Public Sub New()
            MyBase.New()

            Dim ms As MemoryStream

            ' Category, caption, name, message and tooltip all come from the resource table; the
            ' caption and name share one string, and the message and tooltip share another.
            MyBase.m_category = ResourceStrings.GetString(71)
            MyBase.m_caption = ResourceStrings.GetString(4966)
            MyBase.m_message = ResourceStrings.GetString(5005)
            MyBase.m_toolTip = ResourceStrings.GetString(5005)
            MyBase.m_name = ResourceStrings.GetString(4966)
            MyBase.m_helpID = 1009

            MyBase.m_helpFile = MapSession.HelpFilePath

            MyBase.m_bitmap = ImageResources.select_inverse
            ' If the embedded resource cannot be read as a cursor, the error is swallowed, so the
            ' constructor still completes and m_cursor keeps its previous value.
            Try
                ms = New MemoryStream(ImageResources.sel_new1)
                m_cursor = New System.Windows.Forms.Cursor(ms)
            Catch ex As Exception
            End Try
        End Sub

#Region "Private Variables"
        ''' <summary>
        ''' Editor obtained in OnCreate; Enabled reads it, and OnMouseDown casts it to IEditLayers
        ''' to find the current edit layer.
        ''' </summary>
        Private m_Editor As IEditor
        ''' <summary>
        ''' The same editor object, held WithEvents so that the start and stop editing handlers
        ''' below fire.
        ''' </summary>
        Private WithEvents m_pEditorEvents As Editor
        ''' <summary>
        ''' Focus map held WithEvents and assigned in OnClick, so AfterDraw is handled only after
        ''' the tool has been clicked at least once.
        ''' </summary>
        Private WithEvents m_pActiveViewEvents As Map
        ''' <summary>
        ''' Result of GeoHelper.IsAvailable, set in OnCreate and again each time editing starts or
        ''' stops.
        ''' </summary>
        Private m_bFlg As Boolean
        ''' <summary>
        ''' Compared against a resource marker in AfterDraw to decide whether one extra refresh is
        ''' due.
        ''' </summary>
        Private m_refreshState As String
        Private m_pActiveView As IActiveView
        Private m_pDisplayTransformation As IDisplayTransformation
        Private m_pScreenDisplay As IScreenDisplay
        ''' <summary>
        ''' Last pointer position in screen pixels, updated on every mouse move.
        ''' </summary>
        Private m_nX As Integer
        Private m_nY As Integer
        Private m_ShiftClick As Boolean

#End Region

        Public Overrides Sub OnCreate(ByVal hook As Object)
            Try
                ' A Nothing hook leaves m_enabled untouched, while a hook that is not an ArcMap
                ' application disables the tool.
                If Not hook Is Nothing Then
                    If TypeOf hook Is IMxApplication Then
                        MapSession.MxApplication = hook

                        m_Editor = EditorAccess.GetEditor()
                        m_pEditorEvents = m_Editor

                        ' Outside an edit session, m_bFlg keeps its default False until
                        ' OnStartEditing recomputes it.
                        If m_Editor.EditState = esriEditState.esriStateEditing Then
                            m_bFlg = GeoHelper.IsAvailable(ResourceStrings.GetString(4537))
                        End If

                        MyBase.m_enabled = m_bFlg
                    Else
                        MyBase.m_enabled = False
                    End If
                End If
            Catch
                MsgBox(Err.Description, , ResourceStrings.GetString(71))
            End Try
        End Sub

        Public Overrides ReadOnly Property Enabled() As Boolean
            Get
                ' Enabled reads the flag that the start and stop editing handlers keep up to date,
                ' and is False outside an edit session.
                Return m_bFlg AndAlso MapHelpers.IsEditing(m_Editor)
            End Get
        End Property

        ''' <summary>
        ''' If the availability check throws, the flag is cleared, so the tool stays disabled for
        ''' that session.
        ''' </summary>
        Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
            Try
                m_bFlg = GeoHelper.IsAvailable(ResourceStrings.GetString(4537))
            Catch ex As Exception
                m_bFlg = False
                MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546))
            End Try
        End Sub

        ''' <summary>
        ''' Enabled is already False while not editing, so the value computed here only matters for
        ''' the next session; on an exception the flag keeps its previous value.
        ''' </summary>
        Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
            Try
                m_bFlg = GeoHelper.IsAvailable(ResourceStrings.GetString(4537))
            Catch ex As Exception
                MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629))
            End Try
        End Sub

        ''' <summary>
        ''' When m_refreshState holds the pending marker, this requests one more refresh and
        ''' switches the state to the other marker, so the redraw caused by that refresh does not
        ''' trigger yet another one.
        ''' </summary>
        Private Sub m_pActiveViewEvents_AfterDraw(ByVal Display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
            Try
                If m_refreshState = ResourceStrings.GetString(94) Then
                    m_pActiveView.Refresh()
                    m_refreshState = ResourceStrings.GetString(101)
                End If
            Catch ex As Exception
                MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698))
            End Try
        End Sub


        ''' <summary>
        ''' Caches the focus map as the active view, together with its screen display and
        ''' transformation, and binds the map's draw events; these objects reflect whichever map had
        ''' focus at click time.
        ''' </summary>
        Public Overrides Sub OnClick()
            Dim pApp As IApplication
            Dim pMxDoc As IMxDocument
            pApp = MapSession.MxApplication
            pMxDoc = pApp.Document
            m_pActiveView = pMxDoc.FocusMap
            m_pDisplayTransformation = m_pActiveView.ScreenDisplay.DisplayTransformation

            m_pActiveViewEvents = CType(pMxDoc.FocusMap, Map)
            m_pScreenDisplay = m_pActiveView.ScreenDisplay
        End Sub

        ''' <summary>
        ''' Returning True tells ArcMap that the tool handled the right click, so no default context
        ''' menu appears.
        ''' </summary>
        Public Overrides Function OnContextMenu(ByVal x As Integer, ByVal y As Integer) As Boolean
            OnContextMenu = True
        End Function

        Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

        End Sub

        Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

        End Sub

        Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
            Dim bResult As Boolean
            Dim featureCount As Integer
            Dim pActiveView As IActiveView
            Dim editEvent As ESRI.ArcGIS.Editor.IEditLayers
            Dim pEditor As IEditor
            Dim pEnv As IEnvelope
            Dim pFeatClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim pFeatCur As ESRI.ArcGIS.Geodatabase.IFeatureCursor
            Dim pLayer As ESRI.ArcGIS.Carto.IFeatureLayer
            Dim pGeoData As ESRI.ArcGIS.Geodatabase.IGeoDataset
            Dim pSpaRef As ESRI.ArcGIS.Geometry.ISpatialReference
            Dim pMap As ESRI.ArcGIS.Carto.IMap
            Dim pCursor As ESRI.ArcGIS.Framework.IMouseCursor
            ' These start as Nothing so that the Finally block can pass them to ETReleaseObject
            ' even when an early step throws.
            Dim pMxDoc As IMxDocument = Nothing
            pMap = Nothing
            pFeatClass = Nothing
            pFeatCur = Nothing
            Dim invalidArea As ESRI.ArcGIS.Geodatabase.IInvalidArea
            Dim pFillShapeRubberBand As ESRI.ArcGIS.Display.IRubberBand
            Dim pAnglePrecision As Integer
            Dim pPrecision As Integer
            Dim pApp As IApplication
            Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
            Dim pSRef As ISpatialReference
            Dim pOnePnt As IPoint
            Dim pGeo As IGeometry

            Try
                pEditor = EditorAccess.GetEditor()
                m_ShiftClick = True

                pApp = MapSession.MxApplication
                pMxDoc = pApp.Document
                pMap = pMxDoc.FocusMap
                pSRef = pMap.SpatialReference

                pActiveView = pMap
                editEvent = CType(m_Editor, IEditLayers)
                ' Converts the click from screen pixels to map coordinates, then grows the point's
                ' zero-size envelope by the document search tolerance on each side; with a
                ' tolerance of 5 map units, the search box is 10 by 10 and centred on the click.
                pOnePnt = pActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
                pEnv = pOnePnt.Envelope
                pEnv.Expand(pMxDoc.SearchTolerance, pMxDoc.SearchTolerance, False)
                editEvent = CType(m_Editor, IEditLayers)
                pLayer = editEvent.CurrentLayer
                pFeatClass = pLayer.FeatureClass
                pGeoData = pFeatClass
                pSpaRef = pGeoData.SpatialReference
                ' The box is tagged with the map's spatial reference and projected into the
                ' feature class's, so the search runs in the data's coordinates.
                pEnv.SpatialReference = pSRef
                pEnv.Project(pSpaRef)

                featureCount = GeoHelper.CountFeatures(pEnv, pFeatClass, pSpaRef, ResourceStrings.GetString(266))

                ' Zero hits means nothing is under the pointer, and two or more means the pick is
                ' ambiguous; both cases just beep and stop.
                If featureCount <> 1 Then
                    Beep()
                    Exit Sub
                End If

                ' The precision text boxes live on MapSession.MapHandler, so without it the tool
                ' stops silently.
                If MapSession.MapHandler Is Nothing Then
                    Exit Sub
                End If

                ' Non-numeric text falls back to 2; numeric text with a fraction is rounded by the
                ' conversion, so 3.7 gives 4.
                If IsNumeric(MapSession.MapHandler.TxtLPrec.Text) Then
                    pPrecision = CType(MapSession.MapHandler.TxtLPrec.Text, Integer)
                Else
                    pPrecision = 2
                End If


                If IsNumeric(MapSession.MapHandler.TxtAPrec.Text) Then
                    pAnglePrecision = CType(MapSession.MapHandler.TxtAPrec.Text, Integer)
                Else
                    pAnglePrecision = 2
                End If


                ' Uses the same envelope, feature class, spatial reference and resource filter as
                ' the count, so the first feature returned is the one counted above.
                pFeatCur = GeoHelper.SearchFeatures(pEnv, pFeatClass, pSpaRef, ResourceStrings.GetString(266), ResourceStrings.GetString(474))

                pFeature = pFeatCur.NextFeature


                If Not pFeature Is Nothing Then
                    ' ShapeCopy gives the helper its own geometry, so the stored feature shape is
                    ' not touched by whatever the helper does with it.
                    pGeo = pFeature.ShapeCopy
                    bResult = GeometryHelper.ShowSegmentDirection(pGeo, pOnePnt, pAnglePrecision)
                End If

            Catch
                ' Any failure is reported in one message box that carries the error number,
                ' description and source.
                MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4765))
            Finally
                ' The document, map and cursor go through ETReleaseObject; the remaining
                ' references are only set to Nothing.
                MapHelpers.ETReleaseObject(pMxDoc)
                MapHelpers.ETReleaseObject(pMap)
                MapHelpers.ETReleaseObject(pFeatCur)
                pEditor = Nothing
                pActiveView = Nothing
                pEnv = Nothing
                pFillShapeRubberBand = Nothing
                editEvent = Nothing
                pLayer = Nothing
                pFeatClass = Nothing
                pSpaRef = Nothing
                invalidArea = Nothing
                pCursor = Nothing
                pGeoData = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Records the pointer position only; nothing is drawn while the mouse moves.
        ''' </summary>
        Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
            Try
                m_nX = X
                m_nY = Y
            Catch ex As Exception
                MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4808))
            End Try
        End Sub

        ''' <summary>
        ''' On every mouse up, this finds a command bar by its resource name, deletes the item whose
        ''' UID comes from the resource table, and refreshes the bar; if the bar or the item is
        ''' missing, nothing changes.
        ''' </summary>
        Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
            Dim pComBar As ESRI.ArcGIS.Framework.ICommandBar
            Dim pDoc As IDocument
            Dim pUID As UID = New ESRI.ArcGIS.esriSystem.UID

            Try
                Dim pComItem As ICommandItem
                Dim pApp As IApplication = MapSession.MxApplication
                pDoc = pApp.Document
                pComBar = CType(pDoc.CommandBars.Find(ResourceStrings.GetString(4867)), ICommandBar)
                If pComBar Is Nothing Then
                    Exit Sub
                Else
                    pUID = New ESRI.ArcGIS.esriSystem.UID
                    pUID.Value = ResourceStrings.GetString(4894)
                    pComItem = pComBar.Find(pUID)
                    If Not pComItem Is Nothing Then
                        pComItem.Delete()
                        pComBar.Refresh()
                    End If
                End If
            Catch
                MsgBox(Err.Description & ResourceStrings.GetString(4959))
            End Try
        End Sub

        Private Sub ReflshCogoForm()
        End Sub
    End Class
End Namespace
