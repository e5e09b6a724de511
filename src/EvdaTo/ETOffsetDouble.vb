' Provides an ArcMap editing tool: the user drags a rectangle, and the features of the current
' edit layer found in it are passed to the runtime's ET_OffsetDouble inside one edit operation.
' OnClick caches the focus map's view, screen display and display transformation, and subscribes
' to its draw events. OnMouseMove stores the pointer position so that pressing S in OnKeyUp can
' ask for a new offset distance near the pointer and save it. OnMouseDown reads the distance and
' corner choice from shared settings, counts and fetches the features, and commits or aborts the
' operation based on the runtime's result. Enabled reports m_bEnabled, which license checks set at
' creation and on each start or stop of editing.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Catalog
Imports Support

Namespace EvdaTo
''' <summary>
''' The three GUIDs here must stay identical to ClassId, InterfaceId and EventsId below, because the
''' attribute and the constants describe the same COM identity.
''' </summary>
<ComClass("a5d9b564-861e-4b1e-aeac-f5b679da89a1", "8e1b01b3-5587-43cb-84b1-ac060ac8e3c6", "d3b8b0b3-740f-48b1-b574-17c13bb2ca0b"), ProgId("RenveTia10.ETOffsetDouble")> _
Public NotInheritable Class ETOffsetDouble
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
    Public Const ClassId As String = "a5d9b564-861e-4b1e-aeac-f5b679da89a1"
    Public Const InterfaceId As String = "8e1b01b3-5587-43cb-84b1-ac060ac8e3c6"
    Public Const EventsId As String = "d3b8b0b3-740f-48b1-b574-17c13bb2ca0b"
#End Region

#Region "class level variables"
    Private m_pEditor As IEditor
    ''' <summary>
    ''' Assigning this WithEvents field in OnCreate is what connects the OnStartEditing and
    ''' OnStopEditing handlers below.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' Set in OnClick to the focus map, so AfterDraw is handled only after the tool has been
    ''' clicked at least once.
    ''' </summary>
    Private WithEvents m_pActiveViewEvents As Map
    Private m_bEnabled As Boolean
    ''' <summary>
    ''' AfterDraw compares this with resource string 94; on a match it refreshes once and switches
    ''' it to string 101, so the refresh doesn't repeat on every draw.
    ''' </summary>
    Private m_currentMsg As String
    Private m_pActiveView As IActiveView
    Private m_pDisplayTransformation As IDisplayTransformation
#End Region

    Private m_pScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' Last pointer position in screen pixels, written by OnMouseMove and turned into map
    ''' coordinates by OnKeyUp.
    ''' </summary>
    Private m_lngXCoordScreen As Integer
    Private m_lngYCoordScreen As Integer

    ''' <summary>
    ''' True only while OnMouseDown checks the editor and tracks the rubber band; it is reset on
    ''' both the early exit and the normal path.
    ''' </summary>
    Private m_bIsSketching As Boolean

    Public Sub New()
        'required for COM registration (Don't remove)
        MyBase.New()
        m_category = ResourceStrings.GetString(71)
        m_caption = ResourceStrings.GetString(44994)
        m_message = ResourceStrings.GetString(45029)
        m_toolTip = ResourceStrings.GetString(45173)
        m_name = ResourceStrings.GetString(45613)
        m_helpID = 1032 'help context id
        m_helpFile = MapSession.HelpFilePath
        m_bitmap = ImageResources.offset_multi1
        ' If the cursor resource can't be read, the exception is swallowed and m_cursor stays
        ' unset.
        Try 'add custom mouse cursor
            Dim pCursorStream As System.IO.MemoryStream = New System.IO.MemoryStream(ImageResources.Select_Rect_ET)
            m_cursor = New System.Windows.Forms.Cursor(pCursorStream)
        Catch ex As Exception
        End Try
    End Sub
#Region "Register Function"
    <ComVisible(False), ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Registration and unregistration build the key from the same format string and the class
        ' GUID, so unregistering removes exactly the key that was registered.
        Dim sKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(sKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(sKey)
    End Sub
#End Region

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then

                    'Get the application object
                    MapSession.MxApplication = CType(hook, IMxApplication)

                    'Initialize the global reference to the editor.
                    m_pEditor = EditorAccess.GetEditor()
                    m_pEditorEvents = m_pEditor

                    ' At creation Enabled is True only if an edit session is
                    ' already running and the license check passes.
                    If m_pEditor.EditState = esriEditState.esriStateEditing Then
                        m_bEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(3078))
                    End If
                    ' The base field is set as well, but Enabled is overridden to return
                    ' m_bEnabled, so m_bEnabled is what ArcMap sees.
                    m_enabled = m_bEnabled

                Else
                    ' With a non-ArcMap hook, m_bEnabled keeps its default False, so the tool
                    ' stays disabled.
                    m_enabled = False
                End If
            End If
        Catch ex As Exception
            Dim result As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(71))
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bEnabled
        End Get
    End Property
    ''' <summary>
    ''' Each new edit session rechecks the license; any error disables the tool and shows the error
    ''' number, description and source.
    ''' </summary>
    Private Sub ETRefreshLicenseStatus() Handles m_pEditorEvents.OnStartEditing
        Try
            m_bEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(3078))
        Catch
            m_bEnabled = False
            Dim result As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546), MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' The license is checked again when editing stops; a failure here only shows a message and
    ''' leaves m_bEnabled as it was.
    ''' </summary>
    Private Sub ETRefreshLicenseStatus1() Handles m_pEditorEvents.OnStopEditing

        Try
            m_bEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(3078))

        Catch
            Dim result As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629), MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub

    Private Sub UpdateSketchCollection(ByVal display As IDisplay, _
                                       ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw

        Try
            ' AfterDraw fires for every draw phase, so the message check keeps Refresh from
            ' running more than once per switch.
            If m_currentMsg = ResourceStrings.GetString(94) Then
                m_pActiveView.Refresh()
                m_currentMsg = ResourceStrings.GetString(101)
            End If
        Catch
            Dim result As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698), MsgBoxStyle.OkOnly, Nothing)
        End Try

    End Sub
    ''' <summary>
    ''' OnKeyUp depends on m_pDisplayTransformation set here, so the tool must be clicked before a
    ''' key press can convert the pointer position.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pApp As IApplication = MapSession.MxApplication
        Dim pMxDoc As IMxDocument = pApp.Document
        m_pActiveView = pMxDoc.FocusMap
        m_pDisplayTransformation = m_pActiveView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = pMxDoc.FocusMap

        m_pScreenDisplay = m_pActiveView.ScreenDisplay
    End Sub

    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)

        Dim etsttModalBox As New NumericInputForm
        Try

            ' The pixel position stored by OnMouseMove is converted to map units, and a slightly
            ' expanded envelope around it is given to the input form.
            Dim pPoint As IPoint = m_pDisplayTransformation.ToMapPoint(m_lngXCoordScreen, m_lngYCoordScreen)

            Dim pEnv As IEnvelope = pPoint.Envelope
            pEnv.Expand(1.1, 1.1, True)


            ' Only the S key opens the prompt, although the point conversion above runs for every
            ' key.
            If keyCode = Keys.S Then


                Dim dModalResult As Double = SettingsAccessor.Settings.OffDist
                dModalResult = etsttModalBox.getModalResult(ResourceStrings.GetString(44810), dModalResult, ResourceStrings.GetString(6825), False, pEnv)

                ' Only a positive entry replaces and saves OffDist; 0 or a negative value leaves
                ' the stored distance unchanged.
                If dModalResult > 0 Then
                    SettingsAccessor.Settings.OffDist = dModalResult
                    SettingsAccessor.Settings.Save()
                End If
            End If
        Catch

            Dim result As MsgBoxResult = MsgBox(Err.Description & ResourceStrings.GetString(106), MsgBoxStyle.OkOnly, Nothing)
        End Try

    End Sub
    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pMxDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pFeatCursor As IFeatureCursor = Nothing
        Dim etsttModalBox As New NumericInputForm
        Dim pEditor As IEditor
        Dim pActiveView As IActiveView
        Dim pEnv As IEnvelope
        Dim pRubberEnv As IRubberBand
        Dim pEditLayers As IEditLayers
        Dim pFeatLayer As IFeatureLayer
        Dim pFC As IFeatureClass
        Dim pGeoDs As IGeoDataset
        Dim pInvArea As IInvalidArea
        Dim bKeepOri As Boolean
        Dim bIsEsaretli As Boolean
        Dim bEditorReady As Boolean
        Dim bResult As Boolean
        Dim bOpStarted As Boolean = False
        Dim intAlongDistinct As Short
        Dim pTransformedProjectSP As ISpatialReference
        Dim dblOffset As Double
        Dim pArea As IArea
        Dim pMap_Sp As ISpatialReference
        Dim pAppRef As AppRef
        Dim CmyMouseCursor As IMouseCursor

        Try
            ' A single runner is created on first use and then shared through MapSession by later
            ' calls.
            If Not MapSession.GenFunRunner Is Nothing Then
            Else
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRun
            End If

            pEditor = EditorAccess.GetEditor()

            m_bIsSketching = True

            bEditorReady = MapHelpers.CheckEditor(pEditor)
            If Not bEditorReady Then
                m_bIsSketching = False
                Exit Sub
            End If

            Dim pApp As IApplication = MapSession.MxApplication
            pMxDoc = pApp.Document
            pMap = pMxDoc.FocusMap


            pMap_Sp = pMap.SpatialReference

            pActiveView = pMap
            pEditLayers = pEditor
            pRubberEnv = New RubberEnvelope
            ' TrackNew blocks while the user drags and returns the rectangle in the map's
            ' coordinates, or Nothing, which ends the click without editing.
            pEnv = pRubberEnv.TrackNew(pMxDoc.ActiveView.ScreenDisplay, Nothing)

            m_bIsSketching = False

            If pEnv Is Nothing Then Exit Sub

            pFeatLayer = pEditLayers.CurrentLayer
            pFC = pFeatLayer.FeatureClass

            ' Get the specified offset out of the settings
            dblOffset = SettingsAccessor.Settings.OffDist
            bKeepOri = SettingsAccessor.Settings.OffParEach
            ' When OffParEach is set, the user is asked for the distance on every drag; an entry
            ' of 0 or less cancels with a message, and an accepted value is saved as the next
            ' default.
            If bKeepOri Then

                dblOffset = etsttModalBox.getModalResult(ResourceStrings.GetString(44810), dblOffset, ResourceStrings.GetString(6825), False, pEnv)
                If dblOffset <= 0 Then
                    Dim result As MsgBoxResult = MsgBox(ResourceStrings.GetString(44841), MsgBoxStyle.OkOnly, Nothing)
                    Exit Sub
                End If
                SettingsAccessor.Settings.OffDist = dblOffset
                SettingsAccessor.Settings.Save()

            End If


            ' The first true setting wins: with OffMit and OffRound both true the value is 2; with
            ' none set, the tool stops before any edit operation is opened.
            If (SettingsAccessor.Settings.OffMit = True) Then
                intAlongDistinct = 2
            ElseIf (SettingsAccessor.Settings.OffBev = True) Then
                intAlongDistinct = 4
            ElseIf (SettingsAccessor.Settings.OffRound = True) Then
                intAlongDistinct = 8
            Else
                Dim result As MsgBoxResult = MsgBox(ResourceStrings.GetString(44912), MsgBoxStyle.OkOnly, Nothing)
                Exit Sub
            End If

            pGeoDs = pFC
            pTransformedProjectSP = pGeoDs.SpatialReference
            ' The envelope is first tagged with the map's reference and then projected into the
            ' feature class's reference, so the count and the query use the data's own
            ' coordinates.
            pEnv.SpatialReference = pMap_Sp
            pEnv.Project(pTransformedProjectSP)


            Dim featureCount As Integer = 0

            'Determine selected objects that lie within the provided extent.
            featureCount = GeoHelper.CountFeatures(pEnv, pFC, pTransformedProjectSP, ResourceStrings.GetString(266))
            ' Returning here happens before StartOperation, so there is no open operation to
            ' abort.
            If featureCount <= 0 Then Exit Sub


            pArea = pEnv
            pInvArea = New InvalidArea
            pInvArea.Display = pEditor.Display

            ' Only a Shift value of exactly 1 sets the flag; for example, Shift together with Ctrl
            ' gives 3, which leaves it False.
            If Shift = 1 Then bIsEsaretli = True Else bIsEsaretli = False

            ' The data source type of the feature class selects which of two resource strings is
            ' passed when the cursor is opened.
            If GeoHelper.GetDataSourceType(pFC) = ResourceStrings.GetString(19909) Then
                pFeatCursor = GeoHelper.GetFeatureCursor(pEnv, pFC, pTransformedProjectSP, ResourceStrings.GetString(266), ResourceStrings.GetString(287))
            Else
                pFeatCursor = GeoHelper.GetFeatureCursor(pEnv, pFC, pTransformedProjectSP, ResourceStrings.GetString(266), ResourceStrings.GetString(474))
            End If

            pEditor.StartOperation()
            ' This flag lets the Catch block abort an operation that is still open, and only that
            ' one.
            bOpStarted = True

            CmyMouseCursor = New MouseCursor
            CmyMouseCursor.SetCursor(2)

            pAppRef = MapSession.MxApplication
            bResult = MapSession.GenFunRunner.ET_OffsetDouble(pFC, pFeatCursor, featureCount, intAlongDistinct, dblOffset, bIsEsaretli, pInvArea, pTransformedProjectSP, pMap_Sp, pAppRef)
            ' The invalid area is redrawn whether the runtime succeeded or not, so the screen
            ' always reflects a commit or an abort.
            pInvArea.Invalidate(CShort(esriScreenCache.esriAllScreenCaches))
            ' The runtime's Boolean result alone decides whether the edits are saved under the
            ' operation name or rolled back.
            If bResult Then
                pEditor.StopOperation(ResourceStrings.GetString(44961))
            Else
                pEditor.AbortOperation()
            End If
            ' The flag is cleared before the table refresh, so an error there can't abort an
            ' operation that has already been stopped or aborted.
            bOpStarted = False

            TableRefresher.ET_RefreshTable(pFeatLayer)

        Catch
            If bOpStarted Then
                bOpStarted = False
                pEditor.AbortOperation()
            End If
            MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(1275), MsgBoxStyle.OkOnly, Nothing)
        Finally
            ' The document, map and feature cursor are released explicitly through the helper; the
            ' other references are only set to Nothing.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pFeatCursor)
            pEditor = Nothing
            pActiveView = Nothing
            pEnv = Nothing
            pRubberEnv = Nothing
            pEditLayers = Nothing
            pFeatLayer = Nothing
            pFC = Nothing
            pTransformedProjectSP = Nothing
            pInvArea = Nothing
            CmyMouseCursor = Nothing
            pGeoDs = Nothing
        End Try
    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Try
            ' The coordinates are only stored here; OnKeyUp reads them the next time a key is
            ' released.
            m_lngXCoordScreen = X
            m_lngYCoordScreen = Y

        Catch ex As Exception
            Dim result As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4808), MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        'Nothing to do
    End Sub
End Class
End Namespace
