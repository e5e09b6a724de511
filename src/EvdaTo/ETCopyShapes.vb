' An ArcMap editing tool that lets the user drag a line on the map and hands its snapped start and
' end points, together with the focus map, to EditorAccess.atv. Editor events enable the tool only
' while the editor's current layer has at least one selected feature. OnClick caches the focus
' map's view, display transformation and screen display, and the mouse handlers depend on that
' cache. OnMouseMove keeps etPC at the snapped cursor position, and OnMouseDown and OnMouseUp read
' it as the line's ends. The snap agent and line feedback are drawn by inversion, so Refresh
' redraws them after a repaint.
Imports System.IO
Imports System.Windows.Forms


Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports Support

Namespace EvdaTo
''' <summary>
''' Registered for COM with the three GUIDs below, so ArcMap can create the tool by its ProgId;
''' BaseTool supplies the default command and tool behaviour that the overrides here replace.
''' </summary>
<ComClass(ETCopyShapes.ClassId, ETCopyShapes.InterfaceId, ETCopyShapes.EventsId), System.Runtime.InteropServices.ProgId("RenveTia10.ETCopyShapes")> Public NotInheritable Class ETCopyShapes
    Inherits BaseTool

    '*** Component Category Registration ***
    <System.Runtime.InteropServices.ComRegisterFunction(), System.Runtime.InteropServices.ComVisible(False)> Shared _
    Sub RegisterFunction(ByVal registerType As Type)

        ' COM calls this when the assembly is registered, and the helper adds the class to
        ' ArcMap's commands category so the tool can be placed on a toolbar.
        RegisterFunctionHelper(registerType)

    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunction(), System.Runtime.InteropServices.ComVisible(False)> Shared _
    Sub UnregisterFunction(ByVal registerType As Type)

        UnregisterFunctionHelper(registerType)

    End Sub

    Private Shared Sub RegisterFunctionHelper(ByVal o As Type)

        Dim strKey As String
        ' The key is built by formatting the class GUID into a resource format string;
        ' UnregisterFunctionHelper builds it the same way, so both target the same entry.
        strKey = String.Format(ResourceStrings.atr(1), o.GUID)

        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(strKey)

    End Sub

    Private Shared Sub UnregisterFunctionHelper(ByVal o As Type)

        Dim strKey As String
        strKey = String.Format(ResourceStrings.atr(1), o.GUID)

        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(strKey)
    End Sub

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "763bc1e3-bfb6-4699-b5f2-4686c3c5c643"
    Public Const InterfaceId As String = "e6fb68dd-c65c-4f4a-a94e-fceef1a6cf3a"
    Public Const EventsId As String = "6cbdd306-fde4-4528-9d97-92b7bc6b4aaf"
#End Region

#Region "Class Members"
    ''' <summary>
    ''' m_bEnabled is what the Enabled property reports. It is false until an editor event handler
    ''' finds a selection.
    ''' </summary>
    Dim m_pEditor As ESRI.ArcGIS.Editor.IEditor
    Dim m_bEnabled As Boolean
    Dim m_pActiveView As ESRI.ArcGIS.Carto.IActiveView
    Dim CurDisplayTrans As ESRI.ArcGIS.Display.IDisplayTransformation
    Dim etNewLine As ESRI.ArcGIS.Display.INewLineFeedback
    Dim etSD As ESRI.ArcGIS.Display.IScreenDisplay
    ''' <summary>
    ''' Compared only in AfterDraw, which refreshes once while it equals atr(94) and then changes
    ''' it.
    ''' </summary>
    Dim m_refreshState As String
    Dim ETbDown As Boolean
    Dim etX As Integer, etY As Integer
    Dim etPA As ESRI.ArcGIS.Geometry.IPoint, etPB As ESRI.ArcGIS.Geometry.IPoint
    Dim ETSnapEnv As ESRI.ArcGIS.Editor.ISnapEnvironment
    ''' <summary>
    ''' The latest snapped cursor position in map units. OnCreate creates it as an empty point, and
    ''' each mouse move replaces it with a new converted point.
    ''' </summary>
    Dim etPC As ESRI.ArcGIS.Geometry.IPoint
    ''' <summary>
    ''' True once a snap agent has been drawn at etPC, so the next move knows there is an inverted
    ''' agent to erase first.
    ''' </summary>
    Dim bHasTempAgent As Boolean
    ''' <summary>
    ''' Assigning these WithEvents fields subscribes the handlers below: the editor in OnCreate, the
    ''' focus map in OnClick.
    ''' </summary>
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    Private WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Captions, tooltip and name come from the shared resource table, and the bitmap and cursor
    ''' come from embedded images.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        MyBase.m_category = ResourceStrings.atr(71)
        MyBase.m_caption = ResourceStrings.atr(57818)
        MyBase.m_message = ResourceStrings.atr(57841)
        MyBase.m_toolTip = ResourceStrings.atr(57841)
        MyBase.m_name = ResourceStrings.atr(57975)
        MyBase.m_helpID = 1023
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.copyShapes2

        ' If the embedded bytes are not a valid cursor, the Cursor constructor throws. The message
        ' is shown and construction goes on with the base class cursor.
        Try
            Dim CursorStream As System.IO.MemoryStream = New System.IO.MemoryStream(ImageResources.sel_new1)
            MyBase.m_cursor = New System.Windows.Forms.Cursor(CursorStream)
        Catch ex As Exception
            MsgBox(Err.Description & ResourceStrings.atr(5210))
        End Try


    End Sub
#End Region


#Region "Overridden Class Methods"

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        ' Only an IMxApplication hook is accepted. Any other hook leaves the tool disabled, and a
        ' null hook changes nothing.
        Try
            'if all is ok write some initialization code 
            If (Not hook Is Nothing) Then

                If (TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication) Then

                    'disable if it is not in ArcMap
                    MapSession.MxApplication = CType(hook, ESRI.ArcGIS.ArcMapUI.IMxApplication)

                    'intialize variable need further
                    m_pEditor = EditorAccess.ats
                    ' Casting to the Editor class is what connects the WithEvents field, so the
                    ' start, stop and selection handlers begin firing from here.
                    Me.m_pEditorEvents = CType(m_pEditor, ESRI.ArcGIS.Editor.Editor)
                    MyBase.m_enabled = m_bEnabled
                    etPC = New ESRI.ArcGIS.Geometry.PointClass
                    ' The same editor object is used again through ISnapEnvironment, which
                    ' OnMouseMove uses to snap the cursor point.
                    ETSnapEnv = m_pEditor

                Else
                    MyBase.m_enabled = False
                End If
            End If
        Catch ex As Exception
            MsgBox(Err.Description, , ResourceStrings.atr(71))
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' m_bEnabled is set only by the m_pEditorEvents handlers, so the tool stays disabled
            ' until one of them finds a selection.
            Return m_bEnabled
        End Get
    End Property


    ''' <summary>
    ''' All three editor handlers recompute m_bEnabled the same way. They reset it to false, then
    ''' set it true only when the current edit layer has a feature class and its selection count is
    ''' above zero. For example, 3 selected features enable the tool, while 0 or a missing layer
    ''' leaves it disabled.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Dim ETTmpEditLayer As ESRI.ArcGIS.Editor.IEditLayers
        Dim ETTmpFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim ETTmpFLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim etTmpFS As ESRI.ArcGIS.Carto.IFeatureSelection
        Dim etTmpSSet As ESRI.ArcGIS.Geodatabase.ISelectionSet2
        Dim ETSubCount As Long
        Try
            m_bEnabled = False
            ETTmpEditLayer = m_pEditor
            ETTmpFLayer = ETTmpEditLayer.CurrentLayer

            If ETTmpFLayer Is Nothing Then
                Exit Sub
            End If

            ETTmpFClass = ETTmpFLayer.FeatureClass
            If ETTmpFClass Is Nothing Then
                Exit Sub
            End If

            ' This is a COM interface cast. A layer without IFeatureSelection throws, and the
            ' Catch shows the error, leaving the tool disabled.
            etTmpFS = ETTmpFLayer
            etTmpSSet = etTmpFS.SelectionSet

            ETSubCount = etTmpSSet.Count

            If ETSubCount > 0 Then
                m_bEnabled = True
            End If
        Catch
            m_bEnabled = False
            MsgBox(ResourceStrings.atr(339) _
                       & Err.Number & ResourceStrings.atr(352) & Err.Description & ResourceStrings.atr(357) & Err.Source & ResourceStrings.atr(4546))
        End Try
    End Sub

    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        Dim ETTmpEditLayer As ESRI.ArcGIS.Editor.IEditLayers
        Dim ETTmpFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim ETTmpFLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim etTmpFS As ESRI.ArcGIS.Carto.IFeatureSelection
        Dim etTmpSSet As ESRI.ArcGIS.Geodatabase.ISelectionSet2
        Dim ETSubCount As Long
        Try
            ' Reset first so that any early exit or error below leaves the tool disabled.
            m_bEnabled = False
            ETTmpEditLayer = m_pEditor
            ETTmpFLayer = ETTmpEditLayer.CurrentLayer

            If ETTmpFLayer Is Nothing Then
                Exit Sub
            End If

            ETTmpFClass = ETTmpFLayer.FeatureClass
            If ETTmpFClass Is Nothing Then
                Exit Sub
            End If

            etTmpFS = ETTmpFLayer
            etTmpSSet = etTmpFS.SelectionSet
            ETSubCount = etTmpSSet.Count

            If ETSubCount > 0 Then
                m_bEnabled = True
            End If
        Catch
            MsgBox(ResourceStrings.atr(339) _
                       & Err.Number & ResourceStrings.atr(352) & Err.Description & ResourceStrings.atr(357) & Err.Source & ResourceStrings.atr(4629))
        End Try
    End Sub

    Private Sub m_pEditorEvents_OnSelectionChanged() Handles m_pEditorEvents.OnSelectionChanged
        Dim ETTmpEditLayer As ESRI.ArcGIS.Editor.IEditLayers
        Dim ETTmpFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim ETTmpFLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim etTmpFS As ESRI.ArcGIS.Carto.IFeatureSelection
        Dim etTmpSSet As ESRI.ArcGIS.Geodatabase.ISelectionSet2
        Dim ETSubCount As Long
        Try
            ' A selection change made while editing re-evaluates the same rule, so clearing the
            ' selection disables the tool at once.
            m_bEnabled = False
            ETTmpEditLayer = m_pEditor
            ETTmpFLayer = ETTmpEditLayer.CurrentLayer

            If ETTmpFLayer Is Nothing Then
                Exit Sub
            End If

            ETTmpFClass = ETTmpFLayer.FeatureClass
            If ETTmpFClass Is Nothing Then
                Exit Sub
            End If

            etTmpFS = ETTmpFLayer
            etTmpSSet = etTmpFS.SelectionSet
            ETSubCount = etTmpSSet.Count

            If ETSubCount > 0 Then
                m_bEnabled = True
            End If
        Catch
            MsgBox(ResourceStrings.atr(339) _
                       & Err.Number & ResourceStrings.atr(352) & Err.Description & ResourceStrings.atr(357) & Err.Source & ResourceStrings.atr(4629))
        End Try
    End Sub

    ''' <summary>
    ''' AfterDraw fires once for each draw phase, so without the state check every phase would
    ''' trigger another full refresh.
    ''' </summary>
    Private Sub m_pActiveViewEvents_AfterDraw(ByVal pDisplay As ESRI.ArcGIS.Display.IDisplay, ByVal pPhase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try

            ' A one-time refresh: after it runs, m_refreshState changes to another value, so later
            ' draw phases skip it.
            If m_refreshState = ResourceStrings.atr(94) Then

                m_pActiveView.Refresh()
                m_refreshState = ResourceStrings.atr(101)

            End If

        Catch
            MsgBox(ResourceStrings.atr(339) _
                      & Err.Number & ResourceStrings.atr(352) & Err.Description & ResourceStrings.atr(357) & Err.Source & ResourceStrings.atr(4698))
        End Try
    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim ApplicationRef As ESRI.ArcGIS.Framework.IApplication
        Dim DocumentRef As ESRI.ArcGIS.ArcMapUI.IMxDocument

        ' The application comes from the shared MapSession value stored in OnCreate, so OnClick
        ' needs OnCreate to have received an ArcMap hook.
        ApplicationRef = MapSession.MxApplication
        DocumentRef = ApplicationRef.Document


        m_pActiveView = DocumentRef.FocusMap
        ' This transformation is cached here and used by OnMouseMove to turn pixel positions into
        ' map points. Until OnClick has run, moves raise an error and show a message.
        CurDisplayTrans = m_pActiveView.ScreenDisplay.DisplayTransformation


        'set bk for add shapes
        m_pActiveViewEvents = DocumentRef.FocusMap
        etSD = m_pActiveView.ScreenDisplay
        ' Cleared so the first mouse move does not invert an agent that was never drawn, which
        ' would leave a stray mark.
        bHasTempAgent = False

        m_pActiveViewEvents = DocumentRef.FocusMap

        etSD = m_pActiveView.ScreenDisplay
        ' OnMouseMove calls MoveTo on this object before any press. OnMouseDown replaces it with
        ' one whose Display is set to the editor's display.
        etNewLine = New ESRI.ArcGIS.Display.NewLineFeedback

    End Sub

#End Region

#Region "Editor Events"

    ''' <summary>
    ''' No keyboard behaviour: key presses are accepted and ignored.
    ''' </summary>
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Try
            etX = X
            etY = Y


            ' InvertAgent draws by inversion, so drawing again at the old etPC erases the previous
            ' agent before the new position is computed.
            If bHasTempAgent Then
                m_pEditor.InvertAgent(etPC, 0)
            End If
            bHasTempAgent = True
            ' ToMapPoint returns a new point, so etPA, which still refers to the previous object,
            ' keeps the press position while the mouse keeps moving.
            etPC = CurDisplayTrans.ToMapPoint(X, Y)
            ' SnapPoint moves etPC in place onto a snap location when one is within tolerance.
            ' Otherwise etPC stays at the raw cursor position.
            Dim bb As Boolean = ETSnapEnv.SnapPoint(etPC)
            m_pEditor.InvertAgent(etPC, 0)

            ' Moving the feedback keeps the rubber-band line's free end on the snapped cursor
            ' during a drag.
            etNewLine.MoveTo(etPC)


        Catch ex As Exception
            MsgBox(ResourceStrings.atr(339) _
                        & Err.Number & ResourceStrings.atr(352) & Err.Description & ResourceStrings.atr(357) & Err.Source & ResourceStrings.atr(443))
        End Try
    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, _
                    ByVal X As Integer, ByVal Y As Integer)

        Try

            ETbDown = True
            ' A fresh feedback bound to the editor's display is started for each press, so each
            ' drag draws its own line.
            etNewLine = New ESRI.ArcGIS.Display.NewLineFeedbackClass
            etNewLine.Display = m_pEditor.Display

            ' The line starts at the last snapped move position, not at the raw X and Y of the
            ' press.
            etPA = etPC

            etNewLine.Start(etPA)

        Catch ex As Exception
            MsgBox(ResourceStrings.atr(339) _
                        & Err.Number & ResourceStrings.atr(352) & Err.Description & ResourceStrings.atr(357) & Err.Source & ResourceStrings.atr(4765))

        Finally

        End Try
    End Sub


    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, _
                   ByVal X As Integer, ByVal Y As Integer)

        Dim ETStepNo As Long
        Dim pDocMxDocument As ESRI.ArcGIS.ArcMapUI.IMxDocument = Nothing
        Dim pMap As ESRI.ArcGIS.Carto.IMap = Nothing
        Dim pPolyline As ESRI.ArcGIS.Geometry.IPolyline = Nothing
        Dim pResult As Boolean
        Dim pEditLayers As ESRI.ArcGIS.Editor.IEditLayers = Nothing
        Dim pCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer = Nothing
        Dim pFeatureGeodataset As ESRI.ArcGIS.Geodatabase.IGeoDataset = Nothing
        Dim m_pSpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Dim pMseCursor As ESRI.ArcGIS.Framework.IMouseCursor = Nothing


        Try
            ' The shared runner is created on first use and reused by later mouse-ups.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRun
            End If

            ETbDown = False
            Dim pApplication As ESRI.ArcGIS.Framework.IApplication
            pApplication = MapSession.MxApplication
            pDocMxDocument = pApplication.Document
            pMap = pDocMxDocument.FocusMap

            ' The end point is the last snapped position from OnMouseMove, matching how the start
            ' was taken in OnMouseDown.
            etPB = etPC
            etNewLine.MoveTo(etPC)
            ' Stop ends the feedback and erases the rubber-band line from the display.
            pPolyline = etNewLine.Stop()

            pMseCursor = New ESRI.ArcGIS.Framework.MouseCursor()
            pMseCursor.SetCursor(2)

            ' The two snapped points and the focus map are passed to EditorAccess.atv, and its
            ' Boolean result is kept in pResult.
            pResult = EditorAccess.atv(etPA, etPB, pMap)

        Catch
            MsgBox(ResourceStrings.atr(339) _
                         & Err.Number & ResourceStrings.atr(352) & Err.Description & ResourceStrings.atr(357) & Err.Source & ResourceStrings.atr(45774) & ETStepNo, _
                         MsgBoxStyle.OkOnly)
        Finally
            ' The Finally block releases the COM references taken in this call, whether or not atv
            ' raised an error.
            MapHelpers.ETReleaseObject(pDocMxDocument)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pCursor)
            pMseCursor = Nothing
            pEditLayers = Nothing
            pFeatureLayer = Nothing
            pFeatureGeodataset = Nothing
            m_pSpatialReference = Nothing
            pFeatureClass = Nothing


        End Try
    End Sub
    ''' <summary>
    ''' The framework calls this when the display is redrawn. It draws the inverted agent and the
    ''' line feedback again on the given device context so they survive repaints.
    ''' </summary>
    Public Overrides Sub Refresh(ByVal hDC As Integer)
        Dim ApplicationRef As ESRI.ArcGIS.Framework.IApplication
        Dim DocumentRef As ESRI.ArcGIS.ArcMapUI.IMxDocument
        ApplicationRef = MapSession.MxApplication
        DocumentRef = ApplicationRef.Document



        ' Errors here are swallowed so that a failed redraw does not interrupt the display's
        ' repaint with a message box.
        Try
            m_pEditor.InvertAgent(etPC, hDC)
            If Not etNewLine Is Nothing Then
                etNewLine.Refresh(hDC)
            End If

        Catch ex As Exception

        Finally

            ' The document reference is released even when the redraw fails.
            MapHelpers.ETReleaseObject(DocumentRef)
        End Try
    End Sub

#End Region




End Class
End Namespace
