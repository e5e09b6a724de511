Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Display

Imports System.Runtime.InteropServices

Imports Support

Namespace EvdaTo
<ComClass(ETCleanDangles.ClassId, ETCleanDangles.InterfaceId, ETCleanDangles.EventsId), _
 ProgId("RenveTia10.ETCleanDangles")> _
Public NotInheritable Class ETCleanDangles
    Inherits BaseTool

#Region "COM GUIDs"
    ' COM identity of the class, its interface and its events.
    Public Const ClassId As String = "f5294d2f-1fbe-4de5-b15a-24bdbe342836"
    Public Const InterfaceId As String = "751d3ea9-1683-4150-8d84-1e588e0e6fb3"
    Public Const EventsId As String = "9667b2a9-194c-42cc-af43-c084344d2d0e"
#End Region

#Region "Class Constructor"
    ''' <summary>
    ''' Constructor for the custom tool. 
    '''   Use the constructor to:
    '''   (1) Set tool properties for BaseTool by calling the appropriately named
    '''       methods in the class constructor. This will provide default tool 
    '''       properties. The properties should be set in a manner that best 
    '''       represents the tool. The custom tool may allow these properties to 
    '''       be modified by the user at run time.
    '''   (2) Set other values for any member variables your class may have. 
    ''' </summary>
    Public Sub New()
        MyBase.New()

        m_category = ResourceStrings.GetString(71)              'localizable text for the category name for your tool
        m_caption = ResourceStrings.GetString(33092)            'localizable text for the name of your tool
        m_message = ResourceStrings.GetString(33111)            'localizable text that appears in the status bar 
        ' for your tool
        m_toolTip = ResourceStrings.GetString(33295)            'localizable text for the tooltip that appears 
        'for your tool 
        m_name = ResourceStrings.GetString(33625)               'a unique name for your tool; avoid using spaces
        m_helpID = 1005
        m_helpFile = MapSession.HelpFilePath

        ' For a custom toolbar bitmap use m_bitmap (no deployment work).  
        m_bitmap = ImageResources.CleanDangles1
        ' If the cursor resource cannot be loaded, the error is swallowed and the tool keeps its
        ' default cursor.
        Try
            Dim ms As New System.IO.MemoryStream(ImageResources.Select_Rect_ET)
            m_cursor = New System.Windows.Forms.Cursor(ms)

        Catch ex As System.Exception
        End Try


    End Sub
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Function to register the tool.
    ''' This function is called when the project is registered for COM.
    ''' </summary>
    ''' <param name="registerType"></param>
    ''' <remarks></remarks>
    <ComVisibleAttribute(False), ComRegisterFunctionAttribute()> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)

        ArcGISCategoryRegistration(registerType)

    End Sub

    ''' <summary>
    ''' Function to un-register the tool.
    ''' This function is called when the project is unregistered from COM.
    ''' </summary>
    ''' <param name="registerType"></param>
    ''' <remarks></remarks>
    <ComVisibleAttribute(False), ComUnregisterFunctionAttribute()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)

        ArcGISCategoryUnregistration(registerType)

    End Sub

    ''' <summary>
    ''' The registry key comes from the same format string and the class GUID for both registering
    ''' and unregistering, so the two must stay in step or unregistering leaves the key behind.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region


#Region "Overridden Class Methods"

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = CType(hook, ESRI.ArcGIS.ArcMapUI.IMxApplication)
                    m_pEditor = EditorAccess.GetEditor()  ' get instance of editor
                    m_pEditorEvents = CType(m_pEditor, ESRI.ArcGIS.Editor.Editor)
                    m_enabled = m_pActiveViewEvents_Enabled

                Else
                    m_enabled = False
                End If
            End If
        Catch ex As Exception
            MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try

    End Sub

    ''' <summary>
    ''' Enabled property
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>This can be used to control whether the tool is active or not.</remarks>
    Public Overrides ReadOnly Property Enabled() As Boolean

        Get
            ' This returns the cached flag; it is not recomputed each time the framework asks.
            Enabled = m_pActiveViewEvents_Enabled
        End Get
    End Property

#End Region


#Region "Editor Event Wire Up"

    ''' <summary>
    ''' The editor and the focus map are kept in fields declared WithEvents so that their
    ''' events can be handled at the tool level.
    ''' </summary>
    ''' <remarks></remarks>

    Private m_pEditor As IEditor
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    Private WithEvents m_pActiveViewEvents As ESRI.ArcGIS.Carto.Map
    Private m_pActiveViewEvents_Enabled As Boolean
#End Region

    ''' <summary>
    ''' On failure this disables the tool, while updateEnabled keeps the previous value.
    ''' </summary>
    Private Sub evaluateEnabled() Handles m_pEditorEvents.OnStartEditing
        Try
            m_pActiveViewEvents_Enabled = GeoHelper.CheckLicense(ResourceStrings.GetString(3078))
        Catch ex As Exception
            m_pActiveViewEvents_Enabled = False
            Dim result As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546), , Nothing)
        End Try
    End Sub
    Private Sub updateEnabled() Handles m_pEditorEvents.OnStopEditing
        Try
            m_pActiveViewEvents_Enabled = GeoHelper.CheckLicense(ResourceStrings.GetString(3078))
        Catch ex As Exception
            Dim result As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629), , Nothing)
        End Try
    End Sub

#Region "Feedback code"
    Private m_refreshState As String

    Private m_activeView As IActiveView
    Private m_displayTransformation As IDisplayTransformation
    Private m_screenDisplay As IScreenDisplay

    Private m_mouseX As Integer
    Private m_mouseY As Integer
    Private m_tracking As Boolean

    Private Sub refreshAfterDraw(ByVal display As ESRI.ArcGIS.Display.IDisplay, ByVal phase As esriViewDrawPhase) Handles m_pActiveViewEvents.AfterDraw
        Try
            ' This is a one-shot refresh: switching m_refreshState afterwards stops the refresh from
            ' triggering again on every draw.
            If m_refreshState = ResourceStrings.GetString(94) Then
                m_activeView.Refresh()
                m_refreshState = ResourceStrings.GetString(101)
            End If
        Catch ex As Exception
            Dim result As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4698), , Nothing)
        End Try
    End Sub
    Public Overrides Sub OnClick()

        Dim pApp As IApplication = MapSession.MxApplication
        Dim pMxDoc As IMxDocument = pApp.Document
        ' Each click rebinds the cached view and the WithEvents map to the current focus map, so
        ' OnKeyUp and the map events follow a map switch.
        m_activeView = pMxDoc.FocusMap()
        m_displayTransformation = m_activeView.ScreenDisplay.DisplayTransformation
        m_pActiveViewEvents = pMxDoc.FocusMap()
        m_screenDisplay = m_activeView.ScreenDisplay

    End Sub
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Dim pInputForm As New NumericInputForm, pPoint As IPoint, pnewEnvelope As IEnvelope, dTol As Double, strTol As String = String.Empty
        Try
            ' This uses the last position stored by OnMouseMove and needs OnClick to have set
            ' m_displayTransformation; otherwise the error is caught and shown below.
            pPoint = m_displayTransformation.ToMapPoint(m_mouseX, m_mouseY)
            pnewEnvelope = pPoint.Envelope
            pnewEnvelope.Expand(1.1, 1.1, True)

            ' Letter key codes are the uppercase ASCII values, so Shift does not change the match.
            If keyCode = Asc("S") Then

                dTol = MapHelpers.GetTolerance(pnewEnvelope)

            ElseIf keyCode = Asc("A") Then
                dTol = SettingsAccessor.Settings.DangleTol

                ' The dialog opens with the stored tolerance as its default value.
                dTol = pInputForm.getModalResult(ResourceStrings.GetString(33000), CStr(dTol), ResourceStrings.GetString(6825), False, pnewEnvelope)

                ' A negative entry is stored as 0; for example, typing -2 saves 0. The saved value
                ' is read on the next rectangle drag.
                If dTol < 0 Then dTol = 0

                SettingsAccessor.Settings.DangleTol = dTol
                SettingsAccessor.Settings.Save()
            End If

        Catch ex As Exception
            MsgBox(Err.Description & ResourceStrings.GetString(106))
        End Try
    End Sub

    ''' <summary>
    ''' Keys are acted on only when released, in OnKeyUp.
    ''' </summary>
    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
    End Sub
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pMxDoc As IMxDocument = Nothing, pMap As IMap = Nothing, pCursor As IFeatureCursor = Nothing
        Dim pEditor As IEditor, pOK As Boolean, pEnv As IEnvelope, pFC As IFeatureClass, pItemCount As Integer
        Dim pFeatLayer As IFeatureLayer, dFuzzy As Double, pEditLayer As IEditLayers, EditOK As Boolean
        Dim pActiveView As IActiveView, pRubberEnv As IRubberBand, pInvalidArea As IInvalidArea, pMouseCursor As IMouseCursor
        Dim pAppRef As AppRef, pGeometry As IGeometry

        Dim pGeoDataset As IGeoDataset, pSpatialRef As ISpatialReference, bOpOpen As Boolean = False
        Try
            ' The runner is created on first use and then shared through MapSession.
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRun

            pEditor = EditorAccess.GetEditor()
            m_tracking = True
            EditOK = MapHelpers.ET_MapTocContainsEditableFeatureLayerAndHasSelectedFeature(pEditor)
            Dim pApp As IApplication = MapSession.MxApplication
            pMxDoc = pApp.Document
            pMap = pMxDoc.FocusMap
            pActiveView = pMap
            pEditLayer = pEditor
            pRubberEnv = New ESRI.ArcGIS.Display.RubberEnvelope
            ' TrackNew blocks until the user finishes the rectangle, which is why m_tracking is
            ' only true while the drag is in progress.
            pEnv = pRubberEnv.TrackNew(pMxDoc.ActiveView.ScreenDisplay, Nothing)
            m_tracking = False

            ' This exits before any edit operation is opened, so nothing needs closing.
            If pEnv Is Nothing Then Exit Sub
            pFeatLayer = pEditLayer.CurrentLayer
            pFC = pFeatLayer.FeatureClass
            dFuzzy = SettingsAccessor.Settings.Fuzzy
            ' A fuzzy value of zero or below falls back to the feature class tolerance.
            If dFuzzy <= 0.0# Then dFuzzy = MapHelpers.GetFeatureClassTolerance(pFC)
            pGeoDataset = pFC
            pSpatialRef = pGeoDataset.SpatialReference
            ' The tracked envelope is in map coordinates. It is tagged with the map's spatial
            ' reference and then projected, so the search runs in the feature class's own
            ' coordinates.
            pEnv.SpatialReference = pMap.SpatialReference
            pEnv.Project(pSpatialRef)

            pItemCount = GeoHelper.CountFeaturesInEnvelope(pEnv, pFC, pSpatialRef, ResourceStrings.GetString(266))


            ' When the area holds no features, the tool exits before StartOperation, so no empty
            ' operation appears in the undo list.
            If pItemCount <= 0 Then Exit Sub
            Dim area As IArea = pEnv

            ' The fuzzy value is converted between the feature class and map spatial references at
            ' the envelope's centroid, because unit scale can vary with location.
            dFuzzy = MapHelpers.ConvertDistance(area.Centroid, dFuzzy, pSpatialRef, pMap.SpatialReference)

            pInvalidArea = New InvalidArea

            pInvalidArea.Display = pEditor.Display
            pCursor = GeoHelper.GetFeatureCursor(pEnv, pFC, pSpatialRef, ResourceStrings.GetString(266), ResourceStrings.GetString(474))
            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)

            ' Every normal path from here calls StopOperation with the same name, so the intersect
            ' and the dangle delete form one undoable operation.
            pEditor.StartOperation()
            bOpOpen = True

            Dim bAddOver As Boolean = SettingsAccessor.Settings.AddressOver
            pAppRef = MapSession.MxApplication
            pOK = MapSession.GenFunRunner.ET_SelectAndIntersectRun(pFeatLayer, pCursor, pItemCount, pInvalidArea, dFuzzy, bAddOver, pAppRef)
            ' If the intersect fails, the operation is still closed so that any edits already made
            ' are kept and the table view stays current.
            If Not pOK Then
                pEditor.StopOperation(ResourceStrings.GetString(33037))
                bOpOpen = False
                TableRefresher.ET_RefreshTable(pFeatLayer)
                Exit Sub
            End If

            Dim dDangleTol As Double = SettingsAccessor.Settings.DangleTol
            pGeometry = pEnv
            pAppRef = MapSession.MxApplication
            pOK = MapSession.GenFunRunner.ET_DeleteSelectedDangles(pFC, pSpatialRef, pGeometry, dDangleTol, pAppRef)
            ' Only the area collected during the intersect is redrawn, and it bypasses the screen
            ' cache.
            pInvalidArea.Invalidate(CShort(esriScreenCache.esriNoScreenCache))
            pEditor.StopOperation(ResourceStrings.GetString(33037))
            bOpOpen = False
            TableRefresher.ET_RefreshTable(pFeatLayer)

        Catch ex As Exception
            If bOpOpen Then pEditor.AbortOperation()
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4765))
        Finally
            ' A Finally block also runs on the early Exit Sub paths, so the cursor and document
            ' references are released on every exit.
            Call MapHelpers.ETReleaseObject(CObj(pMxDoc))
            Call MapHelpers.ETReleaseObject(CObj(pMap))
            Call MapHelpers.ETReleaseObject(CObj(pCursor))
            pEditor = Nothing
            pActiveView = Nothing
            pEnv = Nothing
            pRubberEnv = Nothing
            pEditLayer = Nothing
            pFeatLayer = Nothing
            pFC = Nothing
            pGeoDataset = Nothing
            pSpatialRef = Nothing
            pInvalidArea = Nothing
            pMouseCursor = Nothing
        End Try

    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Try
            ' The position is stored for OnKeyUp, which has no coordinates of its own.
            m_mouseX = X : m_mouseY = Y
        Catch ex As Exception
            Dim result As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4808), , Nothing)
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub
#End Region


End Class
End Namespace
