' Provides an ArcMap command, registered for COM and the MxCommands component category, that runs
' an external routine on the selected features of the editor's current layer. OnCreate stores the
' application hook and subscribes to the editor's events. The start-editing and selection-changed
' handlers rerun a license check and store the result in m_bEnabled, which the Enabled property
' returns. OnClick gathers the layer, its spatial reference, the selection and an invalid area,
' and calls ET_Explode inside a single edit operation. It aborts that operation on error and then
' releases COM references.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

Imports System.Math
Imports System.SystemException
Imports System.Array
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.VisualBasic

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Imports ESRI.ArcGIS.Editor

Imports Support

Namespace EvdaTo
''' <summary>
''' The fixed GUIDs and ProgId give the class a stable COM identity; changing them breaks any
''' existing registration and toolbar placement.
''' </summary>
<ComClass(ETExplodeCommand.ClassId, ETExplodeCommand.InterfaceId, ETExplodeCommand.EventsId), ProgId("RenveTia10.ETExplodeCommand")> _
Public NotInheritable Class ETExplodeCommand
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
#Region "COM GUIDs"
    Public Const ClassId As String = "7834c053-d7c9-466e-9d9a-0df7f0f7286b"
    Public Const InterfaceId As String = "4e8fa39f-cf36-4f2f-9323-1096ca85dd16"
    Public Const EventsId As String = "9f65ff7e-cab0-4514-a80b-5cdef37cbf94"
#End Region
    ''' <summary>
    ''' Through IEditor the code reaches edit layers, the display and edit operations.
    ''' </summary>
    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor
    ''' <summary>
    ''' This is the same editor object cast to its coclass, so the Handles clauses below receive its
    ''' events.
    ''' </summary>
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    ''' <summary>
    ''' Holds the cached license result that Enabled reports; it stays False until an editor event
    ''' sets it.
    ''' </summary>
    Private m_bEnabled As Boolean

    ''' <summary>
    ''' Required constructor for ArcGIS component category registration.
    ''' </summary>
    Public Sub New()
        MyBase.m_category = ResourceStrings.GetString(71)
        MyBase.m_caption = ResourceStrings.GetString(13554)

        ' The status-bar message and the tooltip share one resource string.
        MyBase.m_message = ResourceStrings.GetString(13587)


        MyBase.m_toolTip = ResourceStrings.GetString(13587)
        MyBase.m_name = ResourceStrings.GetString(13638)
        MyBase.m_checked = False


        MyBase.m_helpID = 1024
        MyBase.m_helpFile = MapSession.HelpFilePath

    End Sub

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' The runtime calls this during COM registration so the command is also listed in ArcMap's
    ''' command category; ComVisible(False) keeps it off the COM interface.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The key is built from a resource format string and the type GUID; unregistration builds
        ' it the same way, so both touch the same key.
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)

        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)

        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try


            ' With a null hook, m_enabled is left unchanged.
            If Not hook Is Nothing Then
                If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                    ' Set the hook
                    MapSession.MxApplication = CType(hook, IMxApplication)

                    m_pEditor = EditorAccess.GetEditor()
                    ' Assigning the WithEvents field is what attaches UpdateEnabled and
                    ' UpdateEnabledOnSelection.
                    m_pEditorEvents = CType(m_pEditor, ESRI.ArcGIS.Editor.Editor)

                    ' This copies the cached flag, which is normally still False at creation time.
                    m_enabled = m_bEnabled
                Else
                    m_enabled = False
                End If
            End If


        Catch ex As Exception
            ' An error is reported but not rethrown, so the command still loads.
            Dim lResponce As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(71))
        End Try
    End Sub

    ''' <summary>
    ''' ArcMap polls this, and it reads m_bEnabled, not the base m_enabled, so only the editor-event
    ''' handlers change availability.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bEnabled
        End Get
    End Property

    Private Sub UpdateEnabled() Handles m_pEditorEvents.OnStartEditing
        Try
            m_bEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(4537))

        Catch ex As Exception
            ' A failed license check disables the command.
            m_bEnabled = False

            Dim lResponce As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546), MsgBoxStyle.OkOnly)
        End Try

    End Sub

    ''' <summary>
    ''' Unlike UpdateEnabled, an exception here leaves m_bEnabled at its previous value.
    ''' </summary>
    Private Sub UpdateEnabledOnSelection() Handles m_pEditorEvents.OnSelectionChanged
        Try

            m_bEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(4537))

        Catch ex As Exception
            Dim lResponce As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629), MsgBoxStyle.OkOnly)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Dim i As Integer
        Dim bSuccess As Boolean
        Dim bOpStarted As Boolean = False

        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = Nothing
        Dim pMap As ESRI.ArcGIS.Carto.IMap = Nothing
        Dim pEditLayer As ESRI.ArcGIS.Editor.IEditLayers = Nothing
        Dim pLayer As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Dim pSelection As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing

        Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference

        Dim lRwaCount As Integer
        Dim dRwaTime As Double
        Dim pInvalidArea As ESRI.ArcGIS.Geodatabase.IInvalidArea 'Plot in map area
        Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor 'Set Hour Glass
        Dim eaps As ESRI.ArcGIS.Framework.IApplication 'For RefreshWindow

        Try
            ' The runner is created lazily once and then reused from MapSession by later clicks.
            If MapSession.GenFunRunner Is Nothing Then

                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If

            eaps = MapSession.MxApplication

            pMxDoc = CType(eaps.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            pMap = pMxDoc.FocusMap

            ' The editor's current layer is the target; if none is set, the resulting exception is
            ' caught and reported.
            pEditLayer = m_pEditor
            pFeatureLayer = pEditLayer.CurrentLayer
            pLayer = pFeatureLayer.FeatureClass

            pGeoDataset = pLayer
            pSpatialRef = pGeoDataset.SpatialReference
            'Plot in map area
            pInvalidArea = New ESRI.ArcGIS.Carto.InvalidAreaClass
            ' Binding the invalid area to the editor display lets the Invalidate call redraw only
            ' the regions that ET_Explode adds.
            pInvalidArea.Display = m_pEditor.Display

            'Set Hour Glass
            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursorClass
            pMouseCursor.SetCursor(2)

            dRwaTime = MapHelpers.GetRowTime(pLayer)
            lRwaCount = MapHelpers.GetRowCount(dRwaTime) - 1

            'Get selection from Layer: pFeatureLayer
            pSelection = GeoHelper.GetSelectedFeatures(i, pSpatialRef, pFeatureLayer, ResourceStrings.GetString(287))

            ' This returns before any edit operation starts, so there is nothing to abort; the
            ' Finally block still runs.
            If pSelection Is Nothing Then
                Dim lResponce As MsgBoxResult = MsgBox(ResourceStrings.GetString(5219), MsgBoxStyle.OkOnly)
                Exit Sub
            End If

            ' The flag is set only after StartOperation succeeds, so the Catch block aborts only
            ' an operation that is actually open.
            m_pEditor.StartOperation()
            bOpStarted = True

            ' Running inside the operation makes every edit ET_Explode performs undoable as one
            ' step; i is passed here as its value after GetSelectedFeatures.
            bSuccess = CType(MapSession.GenFunRunner, GenFunRuntime._TGTEGenFunRun).ET_Explode(pFeatureLayer, pSelection, i, pInvalidArea, pSpatialRef, MapSession.MxApplication)

            ' The redraw is requested before the operation is stopped.
            pInvalidArea.Invalidate(ESRI.ArcGIS.Display.esriScreenCache.esriAllScreenCaches)

            ' The resource string names the operation in the undo list. Clearing the flag
            ' afterwards keeps an error in the table refresh from aborting an operation that has
            ' already been committed.
            Call m_pEditor.StopOperation(ResourceStrings.GetString(13515))
            bOpStarted = False
            Call TableRefresher.ET_RefreshTable(pFeatureLayer)

        Catch ex As Exception
            If bOpStarted Then
                ' Aborting rolls back any partial edits made before the failure.
                m_pEditor.AbortOperation()
                bOpStarted = False
            End If
            Dim lResponce As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(5339), MsgBoxStyle.OkOnly)
        Finally
            'Release MXDocument
            MapHelpers.ETReleaseObject(pMxDoc)
            ' These releases run on every exit path, including the early return when nothing is
            ' selected.
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pEditLayer)
            'Release Selection
            MapHelpers.ETReleaseObject(pSelection)
            'Release FeatureClass
            pFeatureLayer = Nothing
            ' These references are only set to Nothing, which leaves their cleanup to the garbage
            ' collector.
            pInvalidArea = Nothing
            pMouseCursor = Nothing

            pLayer = Nothing

            pGeoDataset = Nothing
            pSpatialRef = Nothing

        End Try

    End Sub

End Class

End Namespace
