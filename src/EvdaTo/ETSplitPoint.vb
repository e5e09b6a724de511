' An ArcMap editing tool that finds the single feature of the current edit layer under a mouse
' click. It then hands that feature, with the clicked point in the layer's spatial reference, to
' the shared GenFunRunner's ET_SplitInPoint2 inside one editor operation. OnCreate stores the
' application in MapSession and subscribes to editor start and stop events, which recompute the
' enabled flag. OnClick caches the focus map's view and display transformation, and OnKeyUp relies
' on that cache together with the pointer position that OnMouseMove records, so OnKeyUp fails into
' its error message until the tool has been clicked.
Option Explicit On
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports Support


Namespace EvdaTo
''' <summary>
''' ComClass and ProgId expose the tool to COM under the three GUIDs below so ArcMap can create it
''' by class ID.
''' </summary>
<ComClass(ETSplitPoint.ClassId, ETSplitPoint.InterfaceId, ETSplitPoint.EventsId), ProgId("RenveTia10.ETSplitPoint")> _
Public NotInheritable Class ETSplitPoint
	Inherits BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs identify the registered COM class and interfaces, so changing them makes ArcMap
    ''' see a different, unregistered tool.
    ''' </summary>
    Public Const ClassId As String = "277b7671-b842-4576-aeef-ab55123e749e"
    Public Const InterfaceId As String = "5b60dffb-5e08-4985-9f5e-cbeab3aeabfa"
    Public Const EventsId As String = "a60e1d58-349d-4f6b-81e7-6f7902ef2b4f"
#End Region

    Private m_pEditor As IEditor
    ''' <summary>
    ''' Declared WithEvents so that assigning the editor in OnCreate wires the OnStartEditing and
    ''' OnStopEditing handlers.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' Assigned in OnClick, which wires ActiveViewAfterDraw to the focus map; reassigning it on a
    ''' later click detaches the handler from the previous map.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map
    Private m_isEnabled As Boolean
    ''' <summary>
    ''' ActiveViewAfterDraw refreshes only while this matches one resource value and then switches
    ''' it to another, so the draw that Refresh causes does not refresh again.
    ''' </summary>
    Private m_drawState As String
    Private m_pActiveView As IActiveView
    Private m_pDisplayTransformation As IDisplayTransformation
    Private m_pScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' Last pointer position in screen pixels, written by OnMouseMove and converted to map
    ''' coordinates by OnKeyUp.
    ''' </summary>
    Private m_mouseX As Integer
    Private m_mouseY As Integer
    Private m_mouseDown As Boolean
#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Run by COM registration; the key built from the type's GUID is added to or removed from the
    ''' ArcMap command category.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Register and unregister format the same resource string with the same GUID, so
        ' unregistration removes exactly the entry registration added.
        Dim key As String = String.Format(ResourceStrings.atr(1), registerType.GUID)
        MxCommands.Register(key)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim key As String = String.Format(ResourceStrings.atr(1), registerType.GUID)
        MxCommands.Unregister(key)
    End Sub

#End Region
    Public Sub New()
        Dim ms As System.IO.MemoryStream

        Dim ex As Exception
        MyBase.m_category = ResourceStrings.atr(71)
        MyBase.m_caption = ResourceStrings.atr(56070)
        MyBase.m_message = ResourceStrings.atr(56099)
        MyBase.m_toolTip = ResourceStrings.atr(56130)
        MyBase.m_name = ResourceStrings.atr(56490)
        MyBase.m_helpID = 1009
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.split_point
        ' If the cursor image cannot be loaded, the exception is ignored and m_Cursor is left
        ' unset, so construction still succeeds.
        Try
            ms = New System.IO.MemoryStream(ImageResources.sel_new1)

            m_Cursor = New System.Windows.Forms.Cursor(ms)

        Catch ex
        End Try

    End Sub

    ''' <summary>
    ''' A Nothing hook changes nothing, and a non-ArcMap hook disables the tool. m_isEnabled becomes
    ''' True only when editing is already under way and GeoHelper.da returns True.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            'Disable if it is not ArcMap
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = CType(hook, IMxApplication)
                    m_pEditor = EditorAccess.ats()
                    m_pEditorEvents = CType(m_pEditor, Editor)
                    If m_pEditor.EditState = esriEditState.esriStateEditing Then m_isEnabled = GeoHelper.da(ResourceStrings.atr(3078))
                    MyBase.m_enabled = m_isEnabled

                Else
                    MyBase.m_enabled = False
                End If

            End If
        Catch ex As Exception
            Dim Result As MsgBoxResult = MsgBox(Err.Description, , ResourceStrings.atr(71))

        End Try
    End Sub

    ''' <summary>
    ''' Returning m_isEnabled rather than the base flag lets the editor event handlers enable or
    ''' disable the tool after creation.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_isEnabled
        End Get
    End Property
    ''' <summary>
    ''' On failure the tool is disabled before the error is shown.
    ''' </summary>
    Private Sub EditorStartEditing() Handles m_pEditorEvents.OnStartEditing
        Try
            m_isEnabled = GeoHelper.da(ResourceStrings.atr(3078))
        Catch
            m_isEnabled = False
            Dim Result As MsgBoxResult = MsgBox(ResourceStrings.atr(339) & Err.Number & ResourceStrings.atr(352) & Err.Description & ResourceStrings.atr(357) & Err.Source & ResourceStrings.atr(4546), , Nothing)
        End Try

    End Sub
    ''' <summary>
    ''' Unlike the start handler, a failure here leaves m_isEnabled at its previous value.
    ''' </summary>
    Private Sub EditorStopEditing() Handles m_pEditorEvents.OnStopEditing
        Try
            m_isEnabled = GeoHelper.da(ResourceStrings.atr(3078))
        Catch
            Dim Result As MsgBoxResult = MsgBox(ResourceStrings.atr(339) & Err.Number & ResourceStrings.atr(352) & Err.Description & ResourceStrings.atr(357) & Err.Source & ResourceStrings.atr(4629), , Nothing)
        End Try

    End Sub
    Private Sub ActiveViewAfterDraw(ByVal DISPLAY As IDisplay, ByVal PHASE As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw

        Try

            If m_drawState = ResourceStrings.atr(94) Then
                m_pActiveView.Refresh()
                m_drawState = ResourceStrings.atr(101)
            End If

        Catch
            Dim Result As MsgBoxResult = MsgBox(ResourceStrings.atr(339) & Err.Number & ResourceStrings.atr(352) & Err.Description & ResourceStrings.atr(357) & Err.Source & ResourceStrings.atr(4698), , Nothing)

        End Try

    End Sub
    ''' <summary>
    ''' Every click re-reads the focus map, so the cached view, transformation and AfterDraw
    ''' subscription follow whichever map is focused at that moment.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim my_thisDoc As IApplication = MapSession.MxApplication
        Dim my_thisMxDoc As IMxDocument = my_thisDoc.Document
        m_pActiveView = my_thisMxDoc.FocusMap
        m_pDisplayTransformation = m_pActiveView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = my_thisMxDoc.FocusMap
        m_pScreenDisplay = m_pActiveView.ScreenDisplay

    End Sub
    ''' <summary>
    ''' Always True, so a context menu is requested on every right click.
    ''' </summary>
    Public Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean

        'Set doPopup to True to enable the ContextMenuStrip
        Dim doPopup As Boolean = True
        Return doPopup

    End Function

    ''' <summary>
    ''' The last pointer position is turned into a map point whose envelope is scaled by 1.1 as a
    ''' ratio. Only the S key then does further work, and any exception, including a missing
    ''' transformation before OnClick, ends in a message.
    ''' </summary>
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

        Dim inputForm As New NumericInputForm
        Dim pe As IPoint
        Dim ei As IEnvelope
        Dim em As Double
        Try
            pe = m_pDisplayTransformation.ToMapPoint(m_mouseX, m_mouseY)
            ei = pe.Envelope
            ei.Expand(1.1, 1.1, True)


            Select Case keyCode
                Case Keys.S 'S
                    em = MapHelpers.asb(ei)


            End Select


        Catch
            Dim Result As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.atr(106), , Nothing)

        End Try
    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub


    ''' <summary>
    ''' A click runs one split attempt, and the Finally block runs on every exit path, including the
    ''' early return.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim re_val As Boolean
        Dim activeView As IActiveView
        Dim editLayers As IEditLayers
        Dim pEditor As IEditor
        Dim bOpStarted As Boolean = False

        Dim fuzzy As Double

        Dim env As IEnvelope
        Dim mx As IMxDocument
        Dim feat_lay As IFeatureLayer
        Dim feat_class As IFeatureClass
        Dim feat_curs As IFeatureCursor
        Dim focusMap As IMap
        Dim num As Integer
        mx = Nothing
        focusMap = Nothing
        feat_class = Nothing
        feat_curs = Nothing
        Dim dg_bd As IGeoDataset
        Dim sp As ISpatialReference
        Dim inf_area As IInvalidArea
        Dim rb As IRubberBand
        Dim addi_ou As Boolean
        Dim my_thisDoc As IApplication
        Dim sp_temp As ISpatialReference, pnt As IPoint
        Dim mc As IMouseCursor
        Dim ref As AppRef

        Dim len_rt As Double

        Try

            ' The runner is created lazily once and shared through MapSession with other callers.
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            pEditor = EditorAccess.ats()

            m_mouseDown = True
            my_thisDoc = MapSession.MxApplication
            mx = my_thisDoc.Document
            focusMap = mx.FocusMap
            sp_temp = focusMap.SpatialReference

            activeView = focusMap

            editLayers = CType(m_pEditor, IEditLayers)
            ' A fuzzy value of zero or less in the settings counts as unset and is replaced from
            ' the current layer's feature class.
            fuzzy = SettingsAccessor.Settings.Fuzzy

            'set default if fuzzy = 0 ie not set.
            If fuzzy <= 0.0# Then
                fuzzy = MapHelpers.art(editLayers.CurrentLayer.FeatureClass)
            End If
            pnt = activeView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)

            'set search envelope from clicked point
            env = pnt.Envelope
            ' The search envelope grows by the document's search tolerance as an absolute
            ' distance, not as a ratio.
            env.Expand(mx.SearchTolerance, mx.SearchTolerance, False)


            editLayers = CType(m_pEditor, IEditLayers)
            feat_lay = editLayers.CurrentLayer
            feat_class = feat_lay.FeatureClass
            dg_bd = feat_class
            sp = dg_bd.SpatialReference

            ' The envelope is tagged with the map's reference before projection so that Project
            ' knows which reference it is converting from.
            env.SpatialReference = sp_temp
            fuzzy = MapHelpers.ash(pnt, fuzzy, sp, sp_temp)


            env.Project(sp)

            num = GeoHelper.CountFeatures(env, feat_class, sp, ResourceStrings.atr(266))

            ' Exactly one hit is required. For example, two overlapping features give num = 2 and
            ' no hit gives 0; either case beeps and exits before any edit operation starts.
            If num <> 1 Then
                Beep()
                Exit Sub
            End If


            ' The point is projected like the envelope, while the map reference is still passed to
            ' the runner separately as sp_temp.
            pnt.SpatialReference = sp_temp
            pnt.Project(sp)

            inf_area = New InvalidArea

            inf_area.Display = m_pEditor.Display
            addi_ou = SettingsAccessor.Settings.AddressOver

            ' bOpStarted marks the open operation so that the Catch block aborts only an operation
            ' that was actually started.
            m_pEditor.StartOperation()
            bOpStarted = True

            feat_curs = GeoHelper.GetFeatureCursor(env, feat_class, sp, ResourceStrings.atr(266), ResourceStrings.atr(287))
            mc = New MouseCursor
            mc.SetCursor(2)
            ref = CType(MapSession.MxApplication, AppRef)
            len_rt = 0.0

            re_val = MapSession.GenFunRunner.ET_SplitInPoint2(feat_lay, feat_curs, pnt, inf_area, ResourceStrings.atr(9170), _
                   fuzzy, sp, sp_temp, Nothing, ref, addi_ou, len_rt)
            ' Screen areas gathered in inf_area during the runner call are redrawn before the
            ' operation is committed under a resource-string name.
            inf_area.Invalidate(esriScreenCache.esriAllScreenCaches)
            m_pEditor.StopOperation(ResourceStrings.atr(56035))
            bOpStarted = False
            ' The layer's table view is refreshed only after a successful commit.
            TableRefresher.ET_RefreshTable(feat_lay)
        Catch
            ' Aborting rolls back any partial edits the runner made before the error.
            If bOpStarted Then m_pEditor.AbortOperation()
            Dim Result As MsgBoxResult = MsgBox(ResourceStrings.atr(339) & Err.Number & ResourceStrings.atr(352) & Err.Description & ResourceStrings.atr(357) & Err.Source & ResourceStrings.atr(4765), , Nothing)

        Finally
            ' The document, map and cursor are passed to MapHelpers.ETReleaseObject rather than
            ' simply dropped like the other locals.
            MapHelpers.ETReleaseObject(mx)
            MapHelpers.ETReleaseObject(focusMap)
            MapHelpers.ETReleaseObject(feat_curs)

            pEditor = Nothing
            activeView = Nothing
            env = Nothing
            rb = Nothing
            editLayers = Nothing
            feat_lay = Nothing
            feat_class = Nothing
            sp = Nothing
            inf_area = Nothing
            mc = Nothing
            dg_bd = Nothing
        End Try

    End Sub


    ''' <summary>
    ''' Only the position is stored; OnKeyUp uses it because key events carry no coordinates.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try

            m_mouseX = X
            m_mouseY = Y


        Catch ex As Exception

            Dim Result As MsgBoxResult = MsgBox(ResourceStrings.atr(339) & Err.Number & ResourceStrings.atr(352) & Err.Description & ResourceStrings.atr(357) & Err.Source & ResourceStrings.atr(4808), , Nothing)

        End Try


    End Sub

    ''' <summary>
    ''' All work happens on mouse down, so releasing the button does nothing.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)


    End Sub

End Class
End Namespace
