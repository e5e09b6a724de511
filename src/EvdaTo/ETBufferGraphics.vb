' Provides an ArcMap tool that buffers features of the data layer chosen in the session panel.
' OnClick asks for a buffer distance and caches the active view, display transformation and map
' events. OnMouseDown then tracks a rectangle and projects it into the layer's spatial reference.
' It gathers the features the rectangle meets and hands them, with the distance and the panel's
' new value, to MapSession.GenFunRunner.ET_BufferGraphics. OnMouseMove records the pointer
' position that OnKeyUp uses when S reopens the distance prompt.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports Support

Namespace EvdaTo
<ComClass(ETBufferGraphics.ClassId, ETBufferGraphics.InterfaceId, ETBufferGraphics.EventsId), _
ProgId("RenveTia10.ETBufferGraphics")> _
Public NotInheritable Class ETBufferGraphics
    Inherits BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' COM identities for the class, its interface and its events. ComClass uses them, and the
    ''' registration functions build the category key from the class GUID, so changing one makes COM
    ''' see a different component.
    ''' </summary>
    Public Const ClassId As String = "4c4641b2-7a78-4fd1-a4f8-58fe75f7c0b8"
    Public Const InterfaceId As String = "9a750a28-967d-4134-99da-92210877e745"
    Public Const EventsId As String = "84c13205-edb9-4768-9b94-f7516859682d"
#End Region

#Region "Component Category Registration"

    ''' <summary>
    ''' Runs when the assembly is registered for COM and adds the tool to the ArcMap command
    ''' category; UnregisterFunction removes the same entry.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub
    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The category key is cConst.cComponentCAD formatted with the class GUID, so registration
        ' and unregistration build the same key as long as that format and ClassId stay unchanged.
        Dim sCat As String = String.Format(cConst.cComponentCAD, registerType.GUID)
        MxCommands.Register(sCat)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sCat As String = String.Format(cConst.cComponentCAD, registerType.GUID)
        MxCommands.Unregister(sCat)
    End Sub

#End Region


    ''' <summary>
    ''' Cache of the last Enabled result; it stays False until Enabled is first read.
    ''' </summary>
    Dim m_bEnabled As Boolean
    Dim m_refreshState As String
    ''' <summary>
    ''' Set from the focus map in OnClick and again in OnMouseDown, whose Finally block clears it.
    ''' </summary>
    Dim m_activeView As ESRI.ArcGIS.Carto.IActiveView
    ''' <summary>
    ''' Assigning the focus map to this WithEvents field in OnClick hooks AfterDraw; each later
    ''' click reassigns it to the current focus map.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map
    ''' <summary>
    ''' Set only in OnClick; OnKeyUp converts the stored pointer position through it, so a key press
    ''' before the first click ends in the Catch message there.
    ''' </summary>
    Dim m_DisplayTrans As IDisplayTransformation
    Dim m_pScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' Last pointer position in screen pixels, written by OnMouseMove and read by OnKeyUp.
    ''' </summary>
    Dim m_iX, m_iY As Integer
    Dim m_selectfinished As Boolean
    ''' <summary>
    ''' Buffer distance passed to ET_BufferGraphics; it starts at 0 and is replaced only by a
    ''' positive answer from the distance prompt in OnClick or OnKeyUp.
    ''' </summary>
    Dim m_DefaultBufferValue As Double

    Public Sub New()
        MyBase.New()

        m_category = cConst.csET
        m_caption = cConst.csBufferGraphics
        m_message = cConst.csPromptSelBufferGraphics
        m_toolTip = cConst.csPromptSelBufferGraphics
        m_name = cConst.csBufferGraphicsName
        m_helpID = 1056
        m_helpFile = MapSession.HelpFilePath
        m_bitmap = ImageResources.buffer_g

        ' The cursor is read from resource bytes through a memory stream; if that fails the
        ' exception is swallowed and m_cursor is left as it was.
        Try
            Dim strm As New System.IO.MemoryStream(ImageResources.Select_Rect_ET)
            m_cursor = New System.Windows.Forms.Cursor(strm)
        Catch ex As Exception
        End Try
    End Sub ''New

    ''' <summary>
    ''' Only an IMxApplication hook is stored in MapSession; any other hook disables the tool, and a
    ''' Nothing hook leaves m_enabled untouched.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = CType(hook, IMxApplication)
                    ' Copies the cached flag, which is still False here unless Enabled has already
                    ' been read.
                    m_enabled = m_bEnabled
                Else
                    m_enabled = False
                End If
            End If
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, cConst.csET)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Each read looks the layer up again. An empty panel name or a name with no matching layer
    ''' gives False; otherwise the result is whether the layer has cConst.ch_ShapeField, cached in
    ''' m_bEnabled.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Dim FCpEChsFeatureLayer As IFeatureLayer
            Dim m_DataLayerName As String
            If Len(Trim(MapSession.Session.cboEChsDataLayer.Text)) > 0 Then
                m_DataLayerName = Trim(MapSession.Session.cboEChsDataLayer.Text)
                FCpEChsFeatureLayer = GeoHelper.ETGetLayerByName(m_DataLayerName)
                If FCpEChsFeatureLayer Is Nothing Then
                    m_bEnabled = False
                    ' Exit Property leaves the return value at its default, so the tool reads as
                    ' disabled.
                    Exit Property
                Else
                    m_bEnabled = GeoHelper.LayerHasField(cConst.ch_ShapeField, FCpEChsFeatureLayer)
                End If
            Else
                m_bEnabled = False
            End If
            Enabled = m_bEnabled
        End Get
    End Property


    Private Sub m_pActiveViewEvents_AfterDraw(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            ' Refreshes the view once after the extent prompt, then clears m_refreshState so later
            ' calls do nothing.
            If (m_refreshState = cConst.csPromptSelExtent) Then
                m_activeView.Refresh()
                m_refreshState = cConst.csNothing
            End If
        Catch ex As Exception
            MsgBox(cConst.csErr & Err.Number & cConst.csErrDes & Err.Description & cConst.csErrSours & Err.Source & cConst.csFailSetCurFinish)
            Exit Sub
        End Try
    End Sub ''m_pActiveViewEvents_AfterDraw

    ''' <summary>
    ''' Caches the view, display transformation and screen display used by the other handlers, then
    ''' shows the modal distance prompt with the view extent and the previous distance as its
    ''' default.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pApplication As IApplication
        Dim pMxdocument As ESRI.ArcGIS.ArcMapUI.IMxDocument
        Dim dDefault As Double
        Dim peForm As NumericInputForm
        pApplication = CType(MapSession.MxApplication, IApplication)
        pMxdocument = CType(pApplication.Document, IMxDocument)
        m_activeView = CType(pMxdocument.FocusMap, IActiveView)
        m_DisplayTrans = m_activeView.ScreenDisplay.DisplayTransformation

        m_pActiveViewEvents = CType(pMxdocument.FocusMap, Map)
        m_pScreenDisplay = m_activeView.ScreenDisplay


        peForm = New NumericInputForm
        dDefault = peForm.getModalResult(cConst.csBufferValue,
                                        m_DefaultBufferValue, cConst.csMultiDes, False, m_activeView.Extent)
        peForm.Dispose()

        ' Only a positive answer replaces the distance; zero or a negative result shows
        ' csFailGetMinAcceptValue and keeps the earlier value, e.g. a previous 25 stays 25 when
        ' the prompt returns 0.
        If (dDefault > 0) Then
            m_DefaultBufferValue = dDefault
        Else
            MsgBox(cConst.csFailGetMinAcceptValue)
            Exit Sub
        End If
    End Sub ''OnClick

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Try
            Dim pGeometry As IPoint
            Dim pEnvelop As IEnvelope
            Dim dReturn As Double
            Dim peForm As NumericInputForm

            ' Turns the last pointer position from OnMouseMove into map coordinates; the envelope
            ' around it is passed to the prompt in place of the view extent that OnClick uses.
            pGeometry = m_DisplayTrans.ToMapPoint(m_iX, m_iY)
            '' Enlarge the envelope by 0.1 (ratio)
            pEnvelop = pGeometry.Envelope
            pEnvelop.Expand(1.1, 1.1, True)

            ' S repeats the distance prompt of OnClick without leaving the tool; F2 opens the
            ' keyboard help topic; other keys do nothing beyond the point conversion above.
            If keyCode = Keys.S Then  ''S selected
                peForm = New NumericInputForm
                dReturn = peForm.getModalResult(cConst.csBufferValue,
                                                m_DefaultBufferValue, cConst.csMultiDes, False, pEnvelop)
                peForm.Dispose()
                If (dReturn > 0) Then
                    m_DefaultBufferValue = dReturn
                Else
                    MsgBox(cConst.csFailGetMinAcceptValue)
                    Exit Sub
                End If
            ElseIf keyCode = Keys.F2 Then  ''Key F2 selected 
                MapSession.ET_ShowHelp(0, cConst.keyboard_buffergraphics)
            End If
        Catch ex As Exception
            MsgBox(Err.Description + cConst.chMsgTitleSpc, MsgBoxStyle.OkOnly, Nothing)
            Exit Sub
        End Try
    End Sub ''OnKeyUp
    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub ''OnKeyDown
    ''' <summary>
    ''' Runs one buffer pass per click. The user drags a rectangle, which is taken in the focus
    ''' map's spatial reference and projected into the feature class's. The features it meets are
    ''' counted and opened as a cursor, and both go with the panel's new value and
    ''' m_DefaultBufferValue to ET_BufferGraphics.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pMxdocument As ESRI.ArcGIS.ArcMapUI.IMxDocument = Nothing
        Dim pEnvelope As IEnvelope
        Dim piaEnvelope As IArea
        Dim pEGrahphicsRubberEnvelope As IRubberBand
        Dim pDataFeatureClass As IFeatureClass
        Dim pEditMap As ESRI.ArcGIS.Carto.IMap = Nothing
        Dim pGraphicsFeatureLayer As IFeatureLayer
        Dim pGraphicsDataSpatialRef As ISpatialReference
        Dim pInvalidArea As IInvalidArea
        Dim strGraphicsDataFeatureClassName, strEditGraphicsSelValue As String
        Dim featureCount As Integer
        Dim pCurrentApp As IApplication
        Dim bBuffered As Boolean
        Dim pGraphicsGeoDataset As IGeoDataset
        Dim pMouseCursor As IMouseCursor
        Dim strMsg As String()
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Me.m_selectfinished = False
        Try
            ' The shared runner is created on first use and kept in MapSession so later calls
            ' reuse it.
            If (MapSession.GenFunRunner Is Nothing) Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If
            pEGrahphicsRubberEnvelope = New RubberEnvelope
            m_selectfinished = True
            pCurrentApp = CType(MapSession.MxApplication, IApplication)
            pMxdocument = CType(pCurrentApp.Document, IMxDocument)
            pEditMap = pMxdocument.FocusMap 'Only input the Focuse Map Spatial Reference
            m_activeView = CType(pEditMap, IActiveView)

            ' Both names are read from the session panel at click time, so a panel change between
            ' clicks applies to the next pass.
            strGraphicsDataFeatureClassName = Trim(MapSession.Session.cboEChsDataLayer.Text)
            strEditGraphicsSelValue = Trim(MapSession.Session.cboNewValue.Text)

            pGraphicsFeatureLayer = GeoHelper.ETGetLayerByName(strGraphicsDataFeatureClassName)
            ' A missing layer, a missing feature class, a cancelled drag or zero matching features
            ' each end the pass without a message.
            If (pGraphicsFeatureLayer Is Nothing) Then
                Exit Sub
            End If

            pDataFeatureClass = pGraphicsFeatureLayer.FeatureClass
            If (pDataFeatureClass Is Nothing) Then
                Exit Sub
            End If

            pGraphicsGeoDataset = CType(pDataFeatureClass, IGeoDataset)
            pGraphicsDataSpatialRef = pGraphicsGeoDataset.SpatialReference

            ''Track the rectangle, and define the spatial reference as the active map view
            pEnvelope = CType(pEGrahphicsRubberEnvelope.TrackNew(m_activeView.ScreenDisplay, Nothing), IEnvelope)
            If (pEnvelope Is Nothing) Then
                Exit Sub
            End If
            ' The tracked envelope is in map units. Tagging it with the map's spatial reference
            ' before Project lets it be converted into the data's coordinate system, so the
            ' spatial query below works in the data's own coordinates.
            pEnvelope.SpatialReference = pEditMap.SpatialReference ''Input the Spatial Reference
            pEnvelope.Project(pGraphicsDataSpatialRef)

            ' The count is taken first and is also passed to ET_BufferGraphics; the cursor is
            ' built from the same envelope, feature class and spatial reference.
            featureCount = GeoHelper.CountFeatures(pEnvelope, pDataFeatureClass,
                                                                                pGraphicsDataSpatialRef, cConst.ET_csFeatureClass)
            If featureCount <= 0 Then
                Exit Sub
            End If

            ''Input the spatial reference of the graphics data and the geometry
            piaEnvelope = CType(pEnvelope, IArea)
            pFeatureCursor = GeoHelper.GetFeatureCursor(pEnvelope, pDataFeatureClass, pGraphicsDataSpatialRef,
                                                              cConst.ET_csFeatureClass, cConst.csET_Area)

            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)

            ' The distance sent is whatever OnClick or OnKeyUp last accepted.
            bBuffered = MapSession.GenFunRunner.ET_BufferGraphics(pFeatureCursor, strEditGraphicsSelValue, featureCount,
                                                       m_DefaultBufferValue, CType(MapSession.MxApplication, AppRef))

        Catch ex As Exception
            ' The message joins the Err fields in a fixed order: label, number, description label,
            ' description, source label, source, then the failure text.
            strMsg = New String() {cConst.csErr, Err.Number, cConst.csErrDes, Err.Description, cConst.csErrSours, Err.Source, cConst.csFailBufferGraphics}
            MsgBox(String.Concat(strMsg), MsgBoxStyle.OkOnly, Nothing)
            Exit Sub
        Finally
            ' Runs on every exit path, including the early Exit Sub returns. It releases the COM
            ' references taken here and clears m_activeView until OnClick or the next OnMouseDown
            ' sets it again.
            MapHelpers.ETReleaseObject(pMxdocument)
            MapHelpers.ETReleaseObject(pEditMap)
            MapHelpers.ETReleaseObject(pFeatureCursor)
            m_activeView = Nothing
            pEnvelope = Nothing
            pEGrahphicsRubberEnvelope = Nothing
            pGraphicsFeatureLayer = Nothing
            pDataFeatureClass = Nothing
            pGraphicsDataSpatialRef = Nothing
            pInvalidArea = Nothing
            pMouseCursor = Nothing
            pGraphicsGeoDataset = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Only records the pointer position for OnKeyUp.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            m_iX = X
            m_iY = Y
        Catch ex As Exception
            MsgBox(cConst.csErr & Err.Number & cConst.csErrDes & Err.Description & cConst.csErrSours & Err.Source & cConst.csFailMouseMove)
            Exit Sub
        End Try
    End Sub ''OnMouseMove

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub ''OnMouseUp


End Class ''ETBufferGraphics


End Namespace
