' ArcMap tool that lets the user drag a line across one feature of the current edit layer and
' passes that feature to GenFunRunner.ET_OffsetPolylineMulti, along with a distance, a copy count
' and a code taken from settings. OnMouseDown starts a rubber-band line at m_pt1, and OnMouseUp
' ends it at m_pt2. OnMouseUp then projects both points into the layer's spatial reference and
' requires the line between them to touch exactly one feature before running the call inside one
' edit operation. The distance and copy count are read from saved settings; they can be entered at
' release time or changed with the S and A keys. OnClick must run before the key and mouse
' handlers, because it sets m_DispTrans, which they all use to convert screen points.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports Support
Namespace EvdaTo
<ComClass(ETOffsetMulti.ClassId, ETOffsetMulti.InterfaceId, ETOffsetMulti.EventsId), ProgId("RenveTia10.ETOffsetMulti")> Public NotInheritable Class ETOffsetMulti
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

    Public Const ClassId As String = "39b3df71-5686-4ad1-8fbc-f65b76339bf2"
    Public Const InterfaceId As String = "a2cb2011-7175-4c20-b1cf-cd470a00242a"
    Public Const EventsId As String = "4a9256ec-7fb9-4cc9-8188-9eef8586f0f6"

    ''' <summary>
    ''' Editor, view and display references below are filled in by OnCreate and OnClick and shared
    ''' by all the event handlers.
    ''' </summary>
    Dim m_Editor As IEditor
    ''' <summary>
    ''' Backs the Enabled property; OnCreate sets it only when an edit session is already running,
    ''' and the editor event handlers recompute it afterwards.
    ''' </summary>
    Dim m_LayerEnabled As Boolean
    Dim m_ActiveView As IActiveView
    Dim m_DispTrans As IDisplayTransformation
    Dim m_NewLineFeedback As INewLineFeedback
    Dim m_Screend As IScreenDisplay
    ''' <summary>
    ''' Compared against resource strings in the AfterDraw handler.
    ''' </summary>
    Dim m_refreshState As String
    ''' <summary>
    ''' True between a mouse press and its release, so that OnMouseMove drags the rubber-band line
    ''' only during a drag.
    ''' </summary>
    Dim m_Active As Boolean
    ''' <summary>
    ''' Last pointer position seen by OnMouseMove; OnKeyUp uses it to place the input form near the
    ''' pointer.
    ''' </summary>
    Dim mouseX As Integer
    Dim mouseY As Integer
    ''' <summary>
    ''' Map point where the drag started; OnMouseUp projects it in place and uses it to find the
    ''' feature.
    ''' </summary>
    Dim m_pt1 As IPoint
    ''' <summary>
    ''' Map point where the drag ended, projected in OnMouseUp and passed on to the offset call.
    ''' </summary>
    Dim m_pt2 As IPoint

    Public Sub New()
        MyBase.New()

        MyBase.m_category = ResourceStrings.GetString(71)
        MyBase.m_caption = ResourceStrings.GetString(45819)

        MyBase.m_message = ResourceStrings.GetString(45850)
        MyBase.m_toolTip = ResourceStrings.GetString(46032)
        MyBase.m_name = ResourceStrings.GetString(46452)
        MyBase.m_helpID = 1120
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.offset_multi

        ' A failure to build the custom cursor only shows a message, so the tool is still created,
        ' with its default cursor.
        Try
            Dim CurCursor As New System.IO.MemoryStream(ImageResources.sel_new1)
            m_cursor = New System.Windows.Forms.Cursor(CurCursor)
        Catch ex As Exception
            MsgBox(Err.Description & ResourceStrings.GetString(5210), MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration so that ArcMap lists the class among its commands.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As System.Type)
        ' The registry key is built by formatting the class GUID into resource string 1;
        ' registration and unregistration must build the same key.
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As System.Type)
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub
#End Region

    ''' <summary>
    ''' Wired to the editor in OnCreate, which lets the start and stop editing handlers below fire.
    ''' </summary>
    WithEvents m_pEditorEvents As Editor

    ''' <summary>
    ''' Wired to the focus map in OnClick, so AfterDraw fires only after the tool has been clicked
    ''' once.
    ''' </summary>
    WithEvents m_pActiveViewEvents As Map

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            If Not hook Is Nothing Then

                If TypeOf hook Is IMxApplication Then

                    ' Stores the application in MapSession, where OnClick and OnMouseUp read it
                    ' back.
                    MapSession.MxApplication = CType(hook, IMxApplication)
                    m_Editor = EditorAccess.GetEditor()
                    m_pEditorEvents = CType(m_Editor, Editor)

                    ' Outside an edit session the flag keeps its previous value, which is False on
                    ' first creation, so the tool starts disabled.
                    If m_Editor.EditState = esriEditState.esriStateEditing Then
                        m_LayerEnabled = GeoHelper.ET_LayerCheck(ResourceStrings.GetString(3078))
                    End If

                    MyBase.m_enabled = m_LayerEnabled

                Else
                    MyBase.m_enabled = False
                End If

            End If
        Catch ex As Exception
            MsgBox(Err.Description, 0, ResourceStrings.GetString(71))
        End Try

    End Sub


    ''' <summary>
    ''' Reads the cached flag instead of checking the layer again, so the value changes only when
    ''' OnCreate or an editor event handler updates it.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_LayerEnabled
        End Get
    End Property

    ''' <summary>
    ''' Rechecks the layer each time editing starts; any error disables the tool and reports the
    ''' error details.
    ''' </summary>
    Private Sub RefreshLayer() Handles m_pEditorEvents.OnStartEditing

        Try
            m_LayerEnabled = GeoHelper.ET_LayerCheck(ResourceStrings.GetString(3078))

        Catch
            m_LayerEnabled = False
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546), MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Rechecks the layer when editing stops; on an error this handler only reports it and does not
    ''' change the flag.
    ''' </summary>
    Private Sub RefreshLayer2() Handles m_pEditorEvents.OnStopEditing

        Try
            m_LayerEnabled = GeoHelper.ET_LayerCheck(ResourceStrings.GetString(3078))

        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629), MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub


    Private Sub m_ActiveViewEvents_AfterDraw(ByVal display As IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            ' The refresh runs only while m_refreshState equals resource string 94; after it, the
            ' field holds resource string 101.
            If m_refreshState = ResourceStrings.GetString(94) Then
                m_ActiveView.Refresh()
                m_refreshState = ResourceStrings.GetString(101)
            End If

        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698), MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Caches the focus map's view, display transformation and screen, and subscribes to its draw
    ''' events; every later mouse and key handler depends on these fields.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pApp As IApplication = CType(MapSession.MxApplication, IApplication)

        Dim pMxDoc As IMxDocument
        pMxDoc = CType(pApp.Document, IMxDocument)
        m_ActiveView = CType(pMxDoc.FocusMap, IActiveView)
        m_DispTrans = m_ActiveView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = CType(pMxDoc.FocusMap, Map)

        m_Screend = m_ActiveView.ScreenDisplay

    End Sub

    ''' <summary>
    ''' Returning True marks the right click as handled, so ArcMap shows no context menu while the
    ''' tool is active.
    ''' </summary>
    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        Return True
    End Function

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim dOffDist As Double
        Dim sOffCopies As Short
        Dim test As New NumericInputForm
        Try


            Dim pPoint As IPoint
            Dim pEnv As IEnvelope

            ' The form is placed around the last pointer position, because key events carry no
            ' coordinates.
            pPoint = m_DispTrans.ToMapPoint(mouseX, mouseY)
            pEnv = pPoint.Envelope
            pEnv.Expand(1.1, 1.1, True)

            ' S edits the offset distance and A edits the copy count; other keys do nothing. Only
            ' positive entries are saved to the settings.
            Select Case keyCode

                Case System.Windows.Forms.Keys.S

                    dOffDist = SettingsAccessor.Settings.OffDist
                    dOffDist = test.getModalResult(ResourceStrings.GetString(44810), dOffDist, ResourceStrings.GetString(6825), False, pEnv)

                    If dOffDist > 0 Then
                        SettingsAccessor.Settings.OffDist = dOffDist
                        SettingsAccessor.Settings.Save()
                    End If

                Case System.Windows.Forms.Keys.A

                    sOffCopies = SettingsAccessor.Settings.OffCopies
                    ' The stored count is used as the form's starting value; a result of zero or
                    ' less leaves the saved count unchanged.
                    sOffCopies = test.getModalResult(ResourceStrings.GetString(45642), CShort(sOffCopies), ResourceStrings.GetString(45671), False, pEnv)

                    If sOffCopies > 0 Then
                        SettingsAccessor.Settings.OffCopies = sOffCopies
                        SettingsAccessor.Settings.Save()
                    Else
                        sOffCopies = SettingsAccessor.Settings.OffCopies
                    End If
            End Select
        Catch
            MsgBox(Err.Description & ResourceStrings.GetString(106), MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Try
            mouseX = X
            mouseY = Y

            ' The rubber-band line exists only after OnMouseDown, so it is moved only while a drag
            ' is active.
            If m_Active = True Then

                m_NewLineFeedback.MoveTo(m_DispTrans.ToMapPoint(X, Y))

            End If
        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(443))
        End Try
    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            m_Active = True 'sets drawing to active

            ' A new feedback line is created on each press, drawn on the editor's display and
            ' anchored at the press point.
            m_NewLineFeedback = New NewLineFeedback
            m_NewLineFeedback.Display = m_Editor.Display
            m_NewLineFeedback.Start(m_DispTrans.ToMapPoint(X, Y))

            m_pt1 = m_DispTrans.ToMapPoint(X, Y)

        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4765), MsgBoxStyle.OkOnly, Nothing)
        Finally

        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Dim blnExtend As Boolean
        Dim dOffDist As Double
        Dim sOffCopies As Short
        Dim lresult As Boolean
        Dim SnapCenter As Boolean
        Dim mapDoc As IMxDocument = Nothing
        Dim map1 As IMap = Nothing
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pInvalidArea As IInvalidArea
        Dim pMouse As IMouseCursor
        Dim iSnap As Short

        Dim pNewPointColl As IPointCollection

        Dim pEnv1 As IEnvelope
        Dim pEnv2 As IEnvelope
        Dim pSpatRef As ISpatialReference ' map data frame

        Dim pPyLine As IPolyline

        Dim i As Long

        Dim pFeatureLayer As IFeatureLayer
        Dim pEditLayers As IEditLayers
        Dim pFeatureClass As IFeatureClass

        Dim sCount As Long

        Dim pGeoDataset As IGeoDataset
        Dim pSpRef As ISpatialReference
        Dim bValue As Boolean

        Dim test As New NumericInputForm

        Try
            ' The shared runner is created on first use and reused by later releases.
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass

            ' Cleared first, so that mouse moves after the release no longer drag the feedback
            ' line.
            m_Active = False

            bValue = MapHelpers.ET_EditorCheck(m_Editor)

            ' i records the last step reached; the error message reports it, and the Catch block
            ' uses it to decide whether to abort the edit operation.
            i = 1

            If SettingsAccessor.Settings.Extend_Action = ResourceStrings.GetString(41248) Then
                blnExtend = True
            Else
                blnExtend = False

            End If

            i = 2
            Dim pApp2 As IApplication
            pApp2 = CType(MapSession.MxApplication, IApplication)
            mapDoc = CType(pApp2.Document, IMxDocument)

            map1 = mapDoc.FocusMap()
            pEditLayers = CType(m_Editor, IEditLayers)
            ' Offsets apply to the editor's current target layer; its spatial reference, read
            ' below, is the one used for the search and the edit.
            pFeatureLayer = pEditLayers.CurrentLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            dOffDist = SettingsAccessor.Settings.OffDist

            pGeoDataset = CType(pFeatureLayer, IGeoDataset)
            pSpRef = pGeoDataset.SpatialReference

            pEnv1 = m_pt1.Envelope
            pEnv2 = m_pt1.Envelope

            ' With asRatio False the expansion is additive. For a search tolerance of 5, the
            ' envelope spans x−5 to x+5 and y−5 to y+5 around the press point. It is used to place
            ' the prompt forms.
            pEnv1.Expand(mapDoc.SearchTolerance, mapDoc.SearchTolerance, False)

            m_NewLineFeedback.MoveTo(m_DispTrans.ToMapPoint(X, Y))

            ' Stopping the feedback erases the rubber band; the polyline it returns is replaced
            ' below by one rebuilt from the projected points.
            pPyLine = m_NewLineFeedback.Stop()
            m_pt2 = m_DispTrans.ToMapPoint(X, Y)

            i = 21
            ' project the current point into map spatial ref, in case is different
            pSpatRef = map1.SpatialReference
            ' Display points are in map coordinates, so they are tagged with the map's reference
            ' before Project converts them into the layer's reference.
            m_pt1.SpatialReference = pSpatRef
            m_pt2.SpatialReference = pSpatRef
            pEnv1.SpatialReference = pSpatRef

            m_pt1.Project(pSpRef)
            m_pt2.Project(pSpRef)
            pEnv1.Project(pSpRef)

            i = 22

            pNewPointColl = New Multipoint
            pNewPointColl.AddPoint(m_pt1)
            pNewPointColl.AddPoint(m_pt2)

            pPyLine = MapHelpers.ET_Get_Polyline_From_Points(pNewPointColl)
            ' Counts the layer features that the drag line meets. Anything other than exactly one,
            ' such as zero or two, stops the tool with a message. The Finally block still releases
            ' objects, because Exit Sub inside Try runs it.
            sCount = GeoHelper.CountFeatures(pPyLine, pFeatureClass, pSpRef, ResourceStrings.GetString(266))

            If sCount <> 1 Then
                MsgBox(ResourceStrings.GetString(41277))
                Exit Sub
            End If

            i = 23
            ' When OffParEach is set, every release asks for the distance. A value of zero or less
            ' cancels without saving; a positive value is saved as the new default.
            SnapCenter = SettingsAccessor.Settings.OffParEach
            If SnapCenter = True Then
                dOffDist = test.getModalResult(ResourceStrings.GetString(44810), dOffDist, ResourceStrings.GetString(6825), False, pEnv1)
                If dOffDist <= 0 Then
                    MsgBox(ResourceStrings.GetString(44841))
                    Exit Sub
                Else
                    SettingsAccessor.Settings.OffDist = dOffDist
                    SettingsAccessor.Settings.Save()
                End If
            End If

            ' A saved count above zero is used without asking. Only a count of zero or less
            ' triggers the prompt, and a non-positive answer cancels.
            sOffCopies = SettingsAccessor.Settings.OffCopies

            If sOffCopies <= 0 Then
                ' The distance prompt closed (and so disposed) its form: the count gets a new one.
                test = New NumericInputForm
                sOffCopies = test.getModalResult(ResourceStrings.GetString(45642), CShort(sOffCopies), ResourceStrings.GetString(45671), False, pEnv1)
                If sOffCopies <= 0 Then
                    MsgBox(ResourceStrings.GetString(45678))
                    Exit Sub
                Else
                    SettingsAccessor.Settings.OffCopies = sOffCopies
                    SettingsAccessor.Settings.Save()
                End If
            End If
            i = 24

            ' The first flag set wins. With OffMit False, OffBev True and OffRound True, iSnap
            ' becomes 4. If none of the three is set, the tool stops with a message.
            If SettingsAccessor.Settings.OffMit = True Then
                iSnap = 2

            ElseIf SettingsAccessor.Settings.OffBev = True Then
                iSnap = 4
            ElseIf SettingsAccessor.Settings.OffRound = True Then
                iSnap = 8
            Else
                MsgBox(ResourceStrings.GetString(44912))
                Exit Sub
            End If

            i = 3
            'Construct feature cursor using ordered data.
            pFeatureCursor = GeoHelper.GetFeatureCursor(pPyLine, pFeatureClass, pSpRef, ResourceStrings.GetString(266), ResourceStrings.GetString(474))
            pMouse = New MouseCursor
            pMouse.SetCursor(2)

            'setup clearing of the selected feature(s)
            pInvalidArea = New InvalidArea
            pInvalidArea.Display = m_Editor.Display

            i = 4
            ' Start and StopOperation group everything the runner writes into one edit operation,
            ' which the editor records as a single undoable step.
            m_Editor.StartOperation()
            i = 41
            ' m_pt2, the release point in the layer's reference, is passed to the runner with both
            ' spatial references and the settings gathered above.
            lresult = MapSession.GenFunRunner.ET_OffsetPolylineMulti(pFeatureClass, pFeatureCursor, m_pt2, iSnap, dOffDist, CInt(sOffCopies), pInvalidArea, pSpRef, pSpatRef, CType(MapSession.MxApplication, AppRef))
            i = 42
            m_Editor.StopOperation(ResourceStrings.GetString(45745))

            TableRefresher.ET_RefreshTable(pFeatureLayer)

            i = 5
            ' Invalidates all screen caches so that the repaint covers every display layer.
            pInvalidArea.Invalidate(CShort(ESRI.ArcGIS.Display.esriScreenCache.esriAllScreenCaches))
        Catch
            ' Only an error raised inside the runner call aborts the operation; at other steps the
            ' operation was either not yet started or already stopped.
            If i = 41 Then m_Editor.AbortOperation()
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(45774) & i, MsgBoxStyle.OkOnly, Nothing)
        Finally
            ' The Finally block runs on success, on error and on every early Exit Sub, so the
            ' document, map and feature cursor COM references are always released.
            MapHelpers.ETReleaseObject(CObj(mapDoc))
            MapHelpers.ETReleaseObject(CObj(map1))
            MapHelpers.ETReleaseObject(CObj(pFeatureCursor))
            pMouse = Nothing
            pEditLayers = Nothing
            pFeatureLayer = Nothing
            pGeoDataset = Nothing
            pSpRef = Nothing
            pFeatureClass = Nothing
        End Try

    End Sub

End Class
End Namespace
