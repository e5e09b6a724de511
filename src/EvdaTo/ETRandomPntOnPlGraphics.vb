' Implements an ArcMap tool that asks for a count of random items and then, for each rectangle the
' user drags, hands the features of the layer named in cboQLayer to ET_RandomGraphicsPl. The count
' lives in intNumOfRndPnt. It starts at 5, and OnClick and the S key in OnKeyUp replace it with a
' positive value from NumericInputForm. OnMouseDown tracks the rectangle, projects it into the
' layer's spatial reference, counts the features inside and opens a cursor on them, then passes
' the cursor, the text of cboTrans, both counts and the application to the shared runner.
' OnMouseMove keeps the last pointer position for OnKeyUp, which also needs the display
' transformation that OnClick stores.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Win32
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.SystemUI
Imports Support

Namespace EvdaTo
''' <summary>
''' COM class whose three GUIDs match the constants below, so ArcMap can create the tool through its
''' ProgId.
''' </summary>
<ComClass("c0954752-d760-4e16-9b69-33b30ad771b6", "b7be7e8c-da58-4441-a05a-5c70814b89a2", "9998adf8-6c11-4ca1-bed9-34b79ea93a0c"), _
 ProgId("RenveTia10.ETRandomPntOnPlGraphics")> _
Public NotInheritable Class ETRandomPntOnPlGraphics
    Inherits BaseTool

#Region "COM GUIDs"
    Public Const ClassId As String = "c0954752-d760-4e16-9b69-33b30ad771b6"
    Public Const InterfaceId As String = "b7be7e8c-da58-4441-a05a-5c70814b89a2"
    Public Const EventsId As String = "9998adf8-6c11-4ca1-bed9-34b79ea93a0c"
#End Region

#Region "ESRI Component Category Registrar generated code"

    ''' <summary>
    ''' Builds the component-category key by inserting the class GUID into a format string from the
    ''' resources, then registers it with MxCommands so ArcMap lists the tool.
    ''' </summary>
    Private Shared Sub Register_ESRI_Controls(ByVal registerType As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetTransString(1), registerType.GUID)
        MxCommands.Register(sKey)
    End Sub

    ''' <summary>
    ''' Builds the same key as Register_ESRI_Controls, so unregistering removes exactly the entry
    ''' that registration added.
    ''' </summary>
    Private Shared Sub Unregister_ESRI_Controls(ByVal registerType As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetTransString(1), registerType.GUID)
        MxCommands.Unregister(sKey)
    End Sub

#End Region

    ''' <summary>
    ''' Cached result of the last Enabled query. OnCreate copies it into m_enabled, where it still
    ''' holds its default False unless Enabled was read before.
    ''' </summary>
    Private m_blEnabled As Boolean
    ''' <summary>
    ''' Read by the AfterDraw handler. When it holds resource string 94, one draw triggers a refresh
    ''' and the handler then switches it to string 101.
    ''' </summary>
    Private m_sOrTool As String
    Private m_pActiveView As IActiveView
    ''' <summary>
    ''' Declared WithEvents so m_pActiveView_AfterDraw runs for the focus map. OnClick assigns it,
    ''' so no AfterDraw events arrive before the first click.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map
    Private m_pDisplayTransform As IDisplayTransformation
    Private m_pScreenDisp As IScreenDisplay
    ''' <summary>
    ''' Last pointer position in screen pixels, written by OnMouseMove and converted to map units in
    ''' OnKeyUp.
    ''' </summary>
    Private m_ix As Integer
    Private m_iy As Integer
    Private m_blmovemouse As Boolean
    ''' <summary>
    ''' Number passed to ET_RandomGraphicsPl on each drag. It keeps its value between clicks, and
    ''' only positive input replaces it.
    ''' </summary>
    Private intNumOfRndPnt As Integer

    Public Sub New()
        MyBase.m_category = ResourceStrings.GetTransString(71)
        MyBase.m_caption = ResourceStrings.GetTransString(10289)
        MyBase.m_message = ResourceStrings.GetTransString(10356)
        MyBase.m_toolTip = ResourceStrings.GetTransString(10356)
        MyBase.m_name = ResourceStrings.GetTransString(10530)
        MyBase.m_helpID = 1056
        MyBase.m_helpFile = MapSession.HelpFilePath
        MyBase.m_bitmap = ImageResources.random_pnt_on_pl


        Try
            Dim xCursor As New IO.MemoryStream(ImageResources.Select_Rect_ET)
            Me.m_cursor = New System.Windows.Forms.Cursor(xCursor)
        Catch Excep As Exception
            'do nothing, use default cursor that is already defined in the base class
        End Try

        ' Default shown in the first count dialog.
        intNumOfRndPnt = 5
    End Sub

#Region "Registrierung für Tool bei ArcID"

    <ComRegisterFunction()> <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        Register_ESRI_Controls(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        Unregister_ESRI_Controls(registerType)
    End Sub
#End Region

    ''' <summary>
    ''' Stores the hosting application in MapSession for the other handlers. A hook that is not an
    ''' IMxApplication disables the tool, and a Nothing hook changes nothing.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = DirectCast(hook, IMxApplication)

                    MyBase.m_enabled = m_blEnabled

                Else
                    MyBase.m_enabled = False
                End If
            End If

        Catch ex As Exception
            Dim bt As MsgBoxResult = MsgBox(Err.Description, , ResourceStrings.GetTransString(71))
        End Try
    End Sub

    ''' <summary>
    ''' Recomputed on every query. The tool is enabled only when the trimmed name in cboQLayer finds
    ''' a feature layer and FindFieldType reports the field named by resource string 4537 on it. An
    ''' empty or blank name disables it without any lookup.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Dim m_pEnabled As ESRI.ArcGIS.Carto.IFeatureLayer
            If Len(Trim(MapSession.Session.cboQLayer.Text)) > 0 Then
                m_pEnabled = GeoHelper.ETGetLayerByName(Trim(MapSession.Session.cboQLayer.Text))

                If m_pEnabled Is Nothing Then
                    m_blEnabled = False
                Else
                    m_blEnabled = GeoHelper.FindFieldType(ResourceStrings.GetTransString(4537), m_pEnabled)
                End If

            Else
                m_blEnabled = False
            End If
            Return m_blEnabled
        End Get

    End Property

    Private Sub m_pActiveView_AfterDraw(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As ESRI.ArcGIS.Carto.esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            ' Switching m_sOrTool away from string 94 limits the handler to a single draw, so the
            ' draw that Refresh causes does not refresh again.
            If m_sOrTool = ResourceStrings.GetTransString(94) Then

                m_pActiveView.Refresh()
                m_sOrTool = ResourceStrings.GetTransString(101)

            End If


        Catch ex As Exception
            Dim bt As MsgBoxResult = MsgBox(ResourceStrings.GetTransString(339) & Err.Number & ResourceStrings.GetTransString(352) & Err.Description & ResourceStrings.GetTransString(357) & Err.Source & ResourceStrings.GetTransString(4698))
        End Try
    End Sub
    ''' <summary>
    ''' Caches the focus map's view, display transformation and screen display for the key and draw
    ''' handlers and subscribes to the map's draw events. It then asks for the count, offering the
    ''' current value as default and passing the visible extent to the form.
    ''' </summary>
    Public Overrides Sub OnClick()

        Dim m_pApp As IApplication = DirectCast(MapSession.MxApplication, IApplication)
        Dim m_pMxDoc As IMxDocument = CType(m_pApp.Document, IMxDocument)
        m_pActiveView = m_pMxDoc.FocusMap
        m_pDisplayTransform = m_pActiveView.ScreenDisplay.DisplayTransformation

        m_pActiveViewEvents = CType(m_pMxDoc.FocusMap, ESRI.ArcGIS.Carto.Map)
        m_pScreenDisp = m_pActiveView.ScreenDisplay
        Dim fAnz As Double

        Dim m_frmRndNumOfPnt As NumericInputForm
        m_frmRndNumOfPnt = New NumericInputForm

        Dim m_visEnv As IEnvelope
        m_visEnv = m_pActiveView.Extent

        fAnz = m_frmRndNumOfPnt.getModalResult(ResourceStrings.GetTransString(9965), CStr(intNumOfRndPnt), ResourceStrings.GetTransString(9992), False, m_visEnv)


        ' CInt rounds half to even, so 2.5 becomes 2 and 3.7 becomes 4. Zero or negative input
        ' shows a message and keeps the old count.
        If fAnz > 0 Then
            intNumOfRndPnt = CInt(fAnz)
        Else
            MsgBox(ResourceStrings.GetTransString(6834))
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Converts the last pointer position to map units through m_pDisplayTransform, which only
    ''' OnClick sets. Before the first click that conversion throws, and the catch shows the error.
    ''' </summary>
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Try
            Dim MyPoint As IPoint = m_pDisplayTransform.ToMapPoint(m_ix, m_iy)
            Dim m_pEnv As IEnvelope
            m_pEnv = MyPoint.Envelope
            ' With the ratio flag set, Expand scales width and height by 1.1 about the centre, so
            ' the box stays centred on the pointer.
            m_pEnv.Expand(1.1, 1.1, True)
            Dim fAnz As Double
            Dim sMessage As String

            ' S reopens the count dialog under the same rules as OnClick, and F2 shows help text
            ' from resource 6015. Any other key only runs the point conversion above.
            If keyCode = Keys.S Then 'S

                Dim m_frmRndNumOfPnt As NumericInputForm
                m_frmRndNumOfPnt = New NumericInputForm

                fAnz = m_frmRndNumOfPnt.getModalResult(ResourceStrings.GetTransString(9965), CStr(intNumOfRndPnt), ResourceStrings.GetTransString(9992), False, m_pEnv)

                If fAnz > 0 Then
                    intNumOfRndPnt = CInt(fAnz)
                Else
                    MsgBox(ResourceStrings.GetTransString(6834))
                    Exit Sub
                End If

            ElseIf keyCode = Keys.F2 Then 'F2
                sMessage = ResourceStrings.GetTransString(6015)
                MapSession.ET_ShowHelp(0, sMessage)
            End If

        Catch ex As Exception
            MsgBox(Err.Description & ResourceStrings.GetTransString(106))
        End Try
    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub

    ''' <summary>
    ''' Does the whole action on one press: TrackNew blocks while the user drags and returns the
    ''' rectangle, or Nothing if none was drawn. Every early Exit Sub still passes through Finally.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim blZufall As Boolean
        Dim iAzahl As Integer
        Dim pActiveView As IActiveView
        Dim pEnvelope As IEnvelope
        Dim pFClass As IFeatureClass
        Dim pFCursor As IFeatureCursor
        Dim pFLayer As IFeatureLayer
        Dim pExt As IGeoDataset
        Dim pSref As ISpatialReference
        Dim pMap As IMap
        Dim pMouseCursor As IMouseCursor
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = Nothing
        pMap = Nothing
        pFCursor = Nothing
        Dim pIArea As IInvalidArea
        Dim pBand As IRubberBand
        Dim m_pApp As IApplication
        Dim pArea As IArea
        Dim cLayer, cTrans As String

        Try
            ' The runner is created once and shared through MapSession for later presses.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If

            pBand = New RubberEnvelopeClass
            m_blmovemouse = True
            m_pApp = DirectCast(MapSession.MxApplication, IApplication)
            pMxDoc = CType(m_pApp.Document, IMxDocument)
            pMap = pMxDoc.FocusMap
            pActiveView = CType(pMap, IActiveView)
            cLayer = Trim(MapSession.Session.cboQLayer.Text)
            cTrans = MapSession.Session.cboTrans.Text
            pFLayer = GeoHelper.ETGetLayerByName(cLayer)
            ' Without a layer named in cboQLayer, or without its feature class, the press does
            ' nothing.
            If pFLayer Is Nothing Then
                Exit Sub
            End If
            pFClass = pFLayer.FeatureClass
            If pFClass Is Nothing Then Exit Sub
            pExt = CType(pFClass, IGeoDataset)
            pSref = pExt.SpatialReference
            pEnvelope = CType(pBand.TrackNew(pActiveView.ScreenDisplay, Nothing), IEnvelope)
            If pEnvelope Is Nothing Then Exit Sub
            ' The tracked box is in map coordinates. Tagging it with the map's reference and
            ' projecting it makes the count and the cursor below query in the layer's own
            ' coordinates.
            pEnvelope.SpatialReference = pMap.SpatialReference
            pEnvelope.Project(pSref)
            ' The count and the cursor use the same envelope, feature class, reference and filter
            ' resource 266, so the count passed on comes from the same query inputs as the cursor.
            ' A rectangle with no features ends here.
            iAzahl = GeoHelper.CountFeatures(pEnvelope, pFClass, pSref, ResourceStrings.GetTransString(266))
            If iAzahl <= 0 Then Exit Sub
            pArea = CType(pEnvelope, IArea)
            pFCursor = GeoHelper.GetFeatureCursor(pEnvelope, pFClass, pSref, ResourceStrings.GetTransString(266), ResourceStrings.GetTransString(474))
            pMouseCursor = New MouseCursor

            pMouseCursor.SetCursor(2)

            ' Hands the cursor, the text of cboTrans, the feature count and the requested number
            ' of random items to the shared runner.
            blZufall = MapSession.GenFunRunner.ET_RandomGraphicsPl(pFCursor, cTrans, iAzahl, intNumOfRndPnt, CType(MapSession.MxApplication, AppRef))
        Catch ex As Exception
            Dim bt As MsgBoxResult = MsgBox(ResourceStrings.GetTransString(339) & Err.Number & ResourceStrings.GetTransString(352) & Err.Description & ResourceStrings.GetTransString(357) & Err.Source & ResourceStrings.GetTransString(1275))
        Finally
            ' pMxDoc, pMap and pFCursor start as Nothing, so the release calls get the same
            ' variables whether or not the press got that far. The other references are only
            ' dropped.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pFCursor)
            pActiveView = Nothing
            pEnvelope = Nothing
            pBand = Nothing
            pFLayer = Nothing
            pFClass = Nothing
            pSref = Nothing
            pIArea = Nothing
            pMouseCursor = Nothing
            pExt = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Records the pointer only; OnKeyUp uses the last position recorded here.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            m_ix = X
            m_iy = Y
        Catch ex As Exception
            Dim bt As MsgBoxResult = MsgBox(ResourceStrings.GetTransString(339) & Err.Number & ResourceStrings.GetTransString(352) & Err.Description & ResourceStrings.GetTransString(357) & Err.Source & ResourceStrings.GetTransString(4808))
        End Try

    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub


End Class
End Namespace
