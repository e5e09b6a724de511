' An ArcMap editing tool that offsets one feature of the editor's current layer, chosen by a mouse
' drag. OnClick caches the focus map's view, display transformation and screen display. The mouse
' and key handlers use the display transformation, so OnClick has to run before them. A press
' starts a rubber-band line, a move drags it, and a release turns the drag into a two-point
' polyline in the layer's spatial reference. That polyline selects the feature, and the offset
' runs on it inside one edit operation. Releasing the S key edits the stored default offset
' distance. The editor's start and stop events keep the cached enabled flag current.
Imports System.IO
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports System.Runtime.InteropServices
Imports GenFunRuntime
Imports Support

Namespace EvdaTo
<ComClass(ETOffsetSingle.ClassId, ETOffsetSingle.InterfaceId, ETOffsetSingle.EventsId), _
 ProgId("RenveTia10.ETOffsetSingle")> _
Public NotInheritable Class ETOffsetSingle
    Inherits BaseTool

    ''' <summary>
    ''' These three GUIDs are passed to ComClass as the COM class, interface and events identities,
    ''' so changing any of them registers a different COM component.
    ''' </summary>
    Public Const ClassId As String = "0acf9a9c-2ecc-4221-b46c-21ddba93a7eb"
    Public Const InterfaceId As String = "4e843ec7-07ed-4ac9-85ae-f217840a3212"
    Public Const EventsId As String = "e7626b4d-c5af-4437-92cc-563eb69e60bf"

    '
    ' Registry Registration
    '
    Private Shared s_instances As New List(Of WeakReference)
    ''' <summary>
    ''' Each instance adds a weak reference to itself to the shared list under a lock, so the list
    ''' does not keep tools alive. If the embedded cursor cannot be built, only a message is shown
    ''' and m_cursor stays unset.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        SyncLock s_instances
            s_instances.Add(New WeakReference(Me))
        End SyncLock
        MyBase.m_category = ResourceStrings.GetString(71)
        MyBase.m_caption = ResourceStrings.GetString(16883)
        MyBase.m_message = ResourceStrings.GetString(45850)
        MyBase.m_toolTip = ResourceStrings.GetString(46510)
        MyBase.m_name = ResourceStrings.GetString(47102)
        MyBase.m_helpID = 1031
        MyBase.m_helpFile = MapSession.HelpFilePath
        Me.m_bitmap = ImageResources.offset_single1
        Try
            ' The cursor is read from an embedded byte resource through a memory stream.
            Dim memStr As New MemoryStream(ImageResources.sel_new1)
            Me.m_cursor = New Cursor(memStr)
        Catch ex As System.Exception
            MsgBox(Err.Description & ResourceStrings.GetString(5210))
        End Try

    End Sub

    ''' <summary>
    ''' The .NET COM registration runs this hook and the unregister hook below. Both pass the type
    ''' to helpers that build their key the same way.
    ''' </summary>
    <ComVisible(False), ComRegisterFunction()> _
    Public Overloads Shared Sub RegisterFunction(ByVal registerType As Type)
        reg(registerType)
    End Sub

    <ComVisible(False), ComUnregisterFunction()> _
    Public Overloads Shared Sub UnregisterFunction(ByVal registerType As Type)
        unreg(registerType)
    End Sub

    ''' <summary>
    ''' Resource string 1 is formatted with the type's GUID, and unreg builds the identical key, so
    ''' unregistering removes exactly the entry that registering added.
    ''' </summary>
    Private Shared Sub reg(ByVal o As Type)
        Dim s As String = String.Format(ResourceStrings.GetString(1), o.GUID)
        MxCommands.Register(s)
    End Sub

    Private Shared Sub unreg(ByVal o As Type)
        Dim s As String = String.Format(ResourceStrings.GetString(1), o.GUID)
        MxCommands.Unregister(s)
    End Sub

    '
    ' Object Declarations	 
    '
    Dim m_Editor As IEditor
    ''' <summary>
    ''' This is the cached result of the GeoHelper check, and Enabled returns it.
    ''' </summary>
    Dim m_bEnabled As Boolean
    Dim m_pActiveView As IActiveView
    Dim m_pDisplayTransform As IDisplayTransformation
    Dim m_pNewLineFeedback As INewLineFeedback
    Dim m_pDisplay As IScreenDisplay
    Dim m_refreshState As String
    Dim m_bMouseDown As Boolean
    ''' <summary>
    ''' These hold the last pointer position in screen pixels, written on every mouse move and read
    ''' by OnKeyUp to place the distance prompt.
    ''' </summary>
    Dim m_iXPosition As Integer
    Dim m_iYPosition As Integer
    ''' <summary>
    ''' This is set in map coordinates on mouse down and then projected in place on mouse up, so
    ''' after a release it is in the layer's spatial reference.
    ''' </summary>
    Dim m_Pointstart As IPoint
    Dim m_Pointend As IPoint

    ''' <summary>
    ''' Assigning the editor to this WithEvents field wires the OnStartEditing and OnStopEditing
    ''' handlers below.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor

    ''' <summary>
    ''' This field is assigned in OnClick, which attaches the AfterDraw handler to the focus map at
    ''' that point.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = hook

                    ' The tool is enabled only if an edit session is already running when the tool
                    ' is created, and the GeoHelper check passes. Enabled returns this cached flag
                    ' until the editor's start and stop events recheck it.
                    m_Editor = EditorAccess.getEditor()
                    ' Assigning the editor here subscribes its edit-session events before the
                    ' initial state check.
                    m_pEditorEvents = m_Editor
                    If m_Editor.EditState = esriEditState.esriStateEditing Then
                        m_bEnabled = GeoHelper.get_EtGeoTool(ResourceStrings.GetString(3078))
                    End If
                    ' A hook that is not an IMxApplication disables the tool. A hook of Nothing
                    ' leaves the enabled state untouched.
                    MyBase.m_enabled = m_bEnabled
                Else
                    MyBase.m_enabled = False
                End If
            End If
        Catch
            MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try
    End Sub

    ''' <summary>
    ''' This overrides the base flag, so only m_bEnabled decides whether ArcMap enables the tool.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bEnabled
        End Get
    End Property

    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Try
            m_bEnabled = GeoHelper.get_EtGeoTool(ResourceStrings.GetString(3078))
        Catch
            ' If the check throws when editing starts, the tool is disabled rather than left in
            ' its previous state.
            m_bEnabled = False
            MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546))
        End Try
    End Sub

    ''' <summary>
    ''' This rechecks with the same call when editing stops. Unlike the start handler, an error here
    ''' leaves m_bEnabled unchanged.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        Try
            m_bEnabled = GeoHelper.get_EtGeoTool(ResourceStrings.GetString(3078))
        Catch
            MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629))
        End Try
    End Sub

    Private Sub m_pActiveViewEvents_AfterDraw(ByVal pDisplay As ESRI.ArcGIS.Display.IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            ' Refresh causes another draw and therefore another AfterDraw. Switching m_refreshState away
            ' makes this a single refresh instead of a loop.
            If m_refreshState = ResourceStrings.GetString(94) Then
                m_pActiveView.Refresh()
                m_refreshState = ResourceStrings.GetString(101)
            End If
        Catch
            MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698))
        End Try
    End Sub

    ''' <summary>
    ''' This caches the view, display transformation and screen display, and hooks the map's draw
    ''' events. OnMouseDown, OnMouseMove, OnMouseUp and OnKeyUp dereference m_pDisplayTransform, so
    ''' they need this to have run first.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim m_pApplication As IApplication = MapSession.MxApplication
        Dim m_doc As IMxDocument = m_pApplication.Document
        m_pActiveView = m_doc.FocusMap
        m_pDisplayTransform = m_pActiveView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = m_doc.FocusMap
        m_pDisplay = m_pActiveView.ScreenDisplay

    End Sub

    ''' <summary>
    ''' Returning True reports the right click as handled, which suppresses ArcMap's default context
    ''' menu while the tool is active.
    ''' </summary>
    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        OnContextMenu = True
    End Function

    ''' <summary>
    ''' Every key release builds the search envelope, but only S opens the prompt. The value entered
    ''' there becomes the stored offset distance used by later mouse releases.
    ''' </summary>
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim mOffsetValUnits As Double
        Dim mVarForm As New NumericInputForm
        Try
            Dim m_ptselgeom As IPoint
            Dim m_envSearch As IEnvelope

            ' The last recorded pointer position is converted to a map point, and its envelope is
            ' handed to the input form.
            m_ptselgeom = m_pDisplayTransform.ToMapPoint(m_iXPosition, m_iYPosition)
            m_envSearch = m_ptselgeom.Envelope
            m_envSearch.Expand(1.1, 1.1, True)
            If keyCode = Keys.S Then 'S
                mOffsetValUnits = SettingsAccessor.Settings.OffDist
                mOffsetValUnits = mVarForm.getModalResult(ResourceStrings.GetString(44810), CStr(mOffsetValUnits), ResourceStrings.GetString(6825), False, m_envSearch)
                ' A result of 0 or below leaves the saved distance unchanged. For example,
                ' entering 2.5 stores and saves OffDist as 2.5.
                If mOffsetValUnits > 0 Then
                    SettingsAccessor.Settings.OffDist = mOffsetValUnits
                    SettingsAccessor.Settings.Save()
                End If
            End If
        Catch
            MsgBox(Err.Description & ResourceStrings.GetString(106))
        End Try
    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    ''' <summary>
    ''' The pointer position is recorded on every move, but the feedback only moves while a press
    ''' started in OnMouseDown is active.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            m_iXPosition = X
            m_iYPosition = Y
            If m_bMouseDown = True Then
                m_pNewLineFeedback.MoveTo(m_pDisplayTransform.ToMapPoint(X, Y))
            End If
        Catch ex As System.Exception
            Dim e As System.Exception = ex

            MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(443))
        End Try
    End Sub


    ''' <summary>
    ''' Each press creates a new feedback on the editor's display and remembers the press point,
    ''' which OnMouseUp uses as the line's start.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, _
     ByVal X As Integer, ByVal Y As Integer)
        Try
            m_bMouseDown = True

            m_pNewLineFeedback = New NewLineFeedbackClass
            m_pNewLineFeedback.Display = m_Editor.Display
            m_pNewLineFeedback.Start(m_pDisplayTransform.ToMapPoint(X, Y))
            m_Pointstart = m_pDisplayTransform.ToMapPoint(X, Y)
        Catch
            MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4765))
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' The release ends the drag and validates the selection and settings, then performs the offset
    ''' as one edit operation. Any early Return happens before StartOperation, so nothing is edited
    ''' in those cases.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, _
     ByVal X As Integer, ByVal Y As Integer)

        ' iStep marks the stage reached and is appended to the error message, so a failure report
        ' shows where it stopped.
        Dim iStep As Long = 0
        Dim bRev As Boolean
        Dim retV As Boolean
        Dim bEditorChecked As Boolean
        Dim bSuggestLarger As Boolean
        ' This flag tells the Catch block whether an operation is open that must be aborted.
        Dim bOpStarted As Boolean = False
        Dim dbTotal As Double
        Dim lRetW As Long
        Dim m_pEditLayers As IEditLayers
        Dim m_pFeatureClass As IFeatureClass
        Dim m_pReqFeatCursor As IFeatureCursor = Nothing
        Dim m_pFLayer As IFeatureLayer
        Dim m_pGeoDs As IGeoDataset
        Dim m_pSpatialReference As ISpatialReference
        Dim m_pMap As IMap = Nothing
        Dim cursor As IMouseCursor
        Dim m_MapDocument As IMxDocument = Nothing
        Dim mVarForm As New NumericInputForm
        Dim m_pInvalidArea As IInvalidArea
        Dim iEndMode As Short
        Dim m_pMultipoint As IPointCollection
        Dim m_pSearchGeom As IEnvelope
        Dim m_pSearchGeomOrig As IEnvelope
        Dim m_pSpatialRefCan As ISpatialReference
        Dim m_pPolyline As IPolyline
        Try
            'get the dll first time
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New TGTEGenFunRunClass
            m_bMouseDown = False
            bEditorChecked = MapHelpers.CheckEditor(m_Editor)
            iStep = 1
            If SettingsAccessor.Settings.Extend_Action = ResourceStrings.GetString(41248) Then
                bSuggestLarger = True
            Else
                bSuggestLarger = False
            End If
            iStep = 2
            Dim App As IApplication = MapSession.MxApplication
            With App
                m_MapDocument = App.Document
                m_pMap = m_MapDocument.FocusMap
                m_pEditLayers = m_Editor
                m_pFLayer = m_pEditLayers.CurrentLayer
                m_pFeatureClass = m_pFLayer.FeatureClass
                dbTotal = SettingsAccessor.Settings.OffDist

                m_pGeoDs = m_pFLayer
                m_pSpatialReference = m_pGeoDs.SpatialReference

                ' The start point's envelope grows by the document's search tolerance and is later
                ' projected with the points. It is only used to place the distance prompt.
                m_pSearchGeom = m_Pointstart.Envelope
                m_pSearchGeomOrig = m_Pointstart.Envelope

                m_pSearchGeom.Expand(m_MapDocument.SearchTolerance, m_MapDocument.SearchTolerance, False)
                ' The feedback is moved to the release point and stopped, which ends the
                ' rubber-band drawing.
                m_pNewLineFeedback.MoveTo(m_pDisplayTransform.ToMapPoint(X, Y))
                m_pNewLineFeedback.Stop()
                m_Pointend = m_pDisplayTransform.ToMapPoint(X, Y)
                iStep = 21
                m_pSpatialRefCan = m_pMap.SpatialReference
                ' Screen-derived points carry no reference yet. Tagging them with the map's
                ' reference and then projecting them gives coordinates that match the layer's
                ' feature class.
                m_Pointstart.SpatialReference = m_pSpatialRefCan
                m_Pointend.SpatialReference = m_pSpatialRefCan
                m_pSearchGeom.SpatialReference = m_pSpatialRefCan

                m_Pointstart.Project(m_pSpatialReference)
                m_Pointend.Project(m_pSpatialReference)
                m_pSearchGeom.Project(m_pSpatialReference)

                iStep = 22
                ' The drag becomes a single segment. For example, a press at A and a release at B
                ' give the polyline A–B, which is used to find the feature.
                m_pMultipoint = New Multipoint

                m_pMultipoint.AddPoint(m_Pointstart)
                m_pMultipoint.AddPoint(m_Pointend)
                m_pPolyline = MapHelpers.MultipointToPolyline(m_pMultipoint)

                lRetW = GeoHelper.CountFeatures(m_pPolyline, m_pFeatureClass, m_pSpatialReference, ResourceStrings.GetString(266))
                ' Unless the count call returns exactly 1, a message is shown and nothing is
                ' edited, so zero or several hits both stop here.
                If lRetW <> 1 Then
                    MsgBox(ResourceStrings.GetString(41277))
                    Return
                End If
                iStep = 23
                ' When OffParEach is set, the user is prompted on every release, and a positive
                ' answer also replaces the stored default. Otherwise the stored OffDist is used as
                ' is.
                If SettingsAccessor.Settings.OffParEach = True Then
                    dbTotal = mVarForm.getModalResult(ResourceStrings.GetString(44810), CStr(dbTotal), ResourceStrings.GetString(6825), False, m_pSearchGeom)
                    If dbTotal <= 0 Then
                        MsgBox(ResourceStrings.GetString(44841))
                        Return
                    Else
                        SettingsAccessor.Settings.OffDist = dbTotal
                        SettingsAccessor.Settings.Save()
                    End If
                End If

                iStep = 24
                ' The first true flag in the order OffMit, OffBev, OffRound picks the end mode 2,
                ' 4 or 8. For example, OffMit and OffRound both True gives 2, and none True aborts
                ' with a message.
                If SettingsAccessor.Settings.OffMit = True Then
                    iEndMode = 2
                ElseIf SettingsAccessor.Settings.OffBev = True Then
                    iEndMode = 4
                ElseIf SettingsAccessor.Settings.OffRound = True Then
                    iEndMode = 8
                Else
                    MsgBox(ResourceStrings.GetString(44912))
                    Return
                End If
                iStep = 25
                ' ArcGIS passes Shift as a bit mask with Shift = 1, Ctrl = 2 and Alt = 4. Only
                ' Shift held alone gives bRev False. No modifiers (0) or Shift+Ctrl (3) give True.
                If Shift = 1 Then
                    bRev = False
                Else
                    bRev = True
                End If
                iStep = 3
                ' This cursor over the features selected by the polyline feeds the offset routine
                ' and is released in Finally.
                m_pReqFeatCursor = GeoHelper.GetFeatureCursor(m_pPolyline, m_pFeatureClass, m_pSpatialReference, ResourceStrings.GetString(266), ResourceStrings.GetString(474))
                cursor = New MouseCursor
                cursor.SetCursor(2)
                m_pInvalidArea = New InvalidArea
                m_pInvalidArea.Display = m_Editor.Display
                iStep = 4


                ' StartOperation and StopOperation bracket the offset so it becomes a single
                ' undoable edit. The Catch block aborts it if anything between them throws.
                m_Editor.StartOperation()
                bOpStarted = True

                iStep = 41
                ' The projected release point is passed together with both the layer and map
                ' references. Changed regions are collected in m_pInvalidArea.
                retV = MapSession.GenFunRunner.ET_OffsetPolyline(m_pFeatureClass, m_pReqFeatCursor, m_Pointend, iEndMode, dbTotal, _
            bRev, m_pInvalidArea, m_pSpatialReference, m_pSpatialRefCan)

                iStep = 42
                m_Editor.StopOperation(ResourceStrings.GetString(46479))
                bOpStarted = False

                TableRefresher.ET_RefreshTable(m_pFLayer)

                iStep = 5
                ' The invalid area collects the regions changed during the offset. They are redrawn
                ' in every screen cache.
                m_pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)

            End With
        Catch
            ' The message includes iStep. The open edit operation is aborted only if
            ' StartOperation had succeeded and StopOperation had not yet run.
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(45774) & CStr(iStep))
            If bOpStarted Then m_Editor.AbortOperation()
        Finally
            ' Finally runs on every path, including the early Returns. It passes the document, map
            ' and feature cursor to the release helper and clears the other references.
            MapHelpers.ETReleaseObject(m_MapDocument)
            MapHelpers.ETReleaseObject(m_pMap)
            MapHelpers.ETReleaseObject(m_pReqFeatCursor)
            cursor = Nothing
            m_pEditLayers = Nothing
            m_pFLayer = Nothing
            m_pGeoDs = Nothing
            m_pSpatialReference = Nothing
            m_pFeatureClass = Nothing
        End Try
    End Sub

End Class
End Namespace
