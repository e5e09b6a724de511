' Provides an ArcMap editor command that runs the shared runner's select-and-intersect routine on
' the selected features of the editor's current layer, inside one edit operation. OnCreate binds
' the command to the ArcMap application and subscribes to editor events. The start and stop
' editing handlers recompute the flag that Enabled reports. OnClick gathers the layer, a cursor
' over its selected features and a buffer tolerance taken from the visible extent, and passes them
' to ET_SelectAndIntersectRun. It then commits or aborts the operation according to the result and
' redraws the dataset extent.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports Support

Namespace EvdaTo

<ComClass(ETIntersectSelectedCommand.ClassId, ETIntersectSelectedCommand.InterfaceId, ETIntersectSelectedCommand.EventsId), _
 ProgId("RenveTia10.ETIntersectSelectedCommand")> _
Public NotInheritable Class ETIntersectSelectedCommand
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "fa212156-725e-447c-a44f-a7e3823f8fcf"
    Public Const InterfaceId As String = "6349307b-cd54-403c-9b63-395abe1e8efa"
    Public Const EventsId As String = "934f1caf-4312-4570-bd89-d3be4e1f483b"
#End Region

#Region "COM Registration Function(s)"
  ''' <summary>
  ''' Called during COM registration: the class GUID is formatted into resource string 1, and the
  ''' resulting key is added to the ArcMap commands category.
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
    Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
    MxCommands.Register(regKey)
  End Sub

  Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
    Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
    MxCommands.Unregister(regKey)
  End Sub

#End Region
    Public Sub New()
        MyBase.New()

        ' All display text comes from the shared resource table by id; the status message and the
        ' tooltip use the same id.
        m_category = ResourceStrings.GetString(71)
        m_caption = ResourceStrings.GetString(14239)
        m_message = ResourceStrings.GetString(14276)
        m_toolTip = ResourceStrings.GetString(14276)
        m_name = ResourceStrings.GetString(14333)
        m_helpID = 1004
        m_helpFile = MapSession.HelpFilePath
        m_checked = False

    End Sub

    Private m_pEditor As IEditor

    ''' <summary>
    ''' This is the same object as m_pEditor, held through the Editor coclass so that WithEvents can
    ''' receive OnStartEditing and OnStopEditing.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If hook Is Nothing Then Exit Sub

            ' The editor is fetched only when the host is ArcMap; any other host leaves the
            ' command disabled.
            If TypeOf hook Is IMxApplication Then

                MapSession.MxApplication = CType(hook, IMxApplication)
                m_pEditor = EditorAccess.GetEditor()
                m_pEditorEvents = CType(m_pEditor, Editor)
                ' This copies m_Enable, which stays False until an editing event has set it.
                m_enabled = m_Enable
            Else
                m_enabled = False
            End If
        Catch ex As Exception
            MsgBox(Err.Description, vbOKOnly, ResourceStrings.GetString(71))
        End Try
    End Sub

    ''' <summary>
    ''' This is the value Enabled returns, and only the two editing event handlers assign it.
    ''' </summary>
    Private m_Enable As Boolean

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_Enable
        End Get
    End Property

    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Try
            ' The flag is recomputed each time editing starts; if the check throws, the command is
            ' disabled.
            m_Enable = GeoHelper.IsToolEnabled(ResourceStrings.GetString(3078))
        Catch ex As Exception
            m_Enable = False
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & _
                   ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546))
        End Try

    End Sub

    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        Try
            ' If this check throws, its Catch leaves m_Enable at its previous value.
            m_Enable = GeoHelper.IsToolEnabled(ResourceStrings.GetString(3078))
        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & _
                   ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629))
        End Try

    End Sub

    Public Overrides Sub OnClick()
        Dim lSelectedSet As Integer
        Dim bSuccess As Boolean
        ' This flag is True only between StartOperation and the matching Stop or Abort, so the
        ' Catch aborts only an operation that is still open.
        Dim bOperationOpen As Boolean = False
        Dim pFeatureLayer As IFeatureLayer
        Dim pGeoDataset As IGeoDataset
        Dim pEnv As IEnvelope
        Dim pInvalidArea As IInvalidArea
        Dim pFeatureClass As IFeatureClass
        Dim pFeatCursor As IFeatureCursor = Nothing
        Dim pMouseCursor As IMouseCursor
        Dim dBuffer As Double
        Dim mxdoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pEditLayers As IEditLayers = Nothing
        Dim GtpObj As Object
        Try
            ' The runner is created on the first click and reused on later clicks.
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass()
            Dim pApp As IApplication
            pApp = CType(MapSession.MxApplication, IApplication)

            mxdoc = CType(pApp.Document, IMxDocument)
            pMap = mxdoc.FocusMap
            pEnv = mxdoc.ActiveView.Extent
            pEditLayers = CType(m_pEditor, IEditLayers)
            pFeatureLayer = pEditLayers.CurrentLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            pGeoDataset = CType(pFeatureClass, IGeoDataset)
            ' lSelectedSet is handed on to the runner together with the cursor.
            pFeatCursor = GeoHelper.GetSelectedFeatures(lSelectedSet, pGeoDataset.SpatialReference, _
                            pFeatureLayer, ResourceStrings.GetString(474))

            ' Returning here happens before StartOperation, so there is nothing to abort; the
            ' Finally block still releases objects.
            If pFeatCursor Is Nothing Then
                MsgBox(ResourceStrings.GetString(13671))
                Exit Sub
            End If

            ' The buffer tolerance is derived from the currently visible extent.
            dBuffer = MapHelpers.BufferMapTolerance(pEnv)

            pInvalidArea = New InvalidArea
            pInvalidArea.Display = m_pEditor.Display

            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)
            ' The operation opens just before the runner, so all of its edits form one undo step.
            m_pEditor.StartOperation()
            bOperationOpen = True

            bSuccess = MapSession.GenFunRunner.ET_SelectAndIntersectRun(pFeatureLayer, _
                        pFeatCursor, lSelectedSet, pInvalidArea, dBuffer, _
                        SettingsAccessor.Settings.AddressOver, CType(MapSession.MxApplication, AppRef))

            ' The whole dataset extent is invalidated, so the redraw covers every feature and not
            ' only the changed ones.
            pInvalidArea.Add(pGeoDataset.Extent)

            pInvalidArea.Invalidate(CShort(esriScreenCache.esriAllScreenCaches))
            If bSuccess Then
                ' The caption becomes the name of the completed operation, and the table is
                ' refreshed only after a successful commit.
                m_pEditor.StopOperation(ResourceStrings.GetString(14239))
                bOperationOpen = False
                TableRefresher.ET_RefreshTable(pFeatureLayer)
            Else
                ' The flag is cleared before AbortOperation, so if the abort throws, the Catch
                ' does not abort a second time.
                bOperationOpen = False
                m_pEditor.AbortOperation()
            End If
        Catch
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & _
                   ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(13799))
            If bOperationOpen Then
                bOperationOpen = False
                m_pEditor.AbortOperation()
            End If
        Finally
            ' This block runs on every path, including the early Exit Sub. mxdoc and pMap may
            ' still be Nothing if the failure came before they were assigned. Each object is
            ' released through ETReleaseObject by way of the Object variable.
            GtpObj = mxdoc
            MapHelpers.ETReleaseObject(GtpObj)
            GtpObj = pMap
            MapHelpers.ETReleaseObject(GtpObj)
            GtpObj = pFeatCursor
            MapHelpers.ETReleaseObject(GtpObj)

            pFeatureLayer = Nothing
            pInvalidArea = Nothing
            pMouseCursor = Nothing

            pFeatureClass = Nothing
            pGeoDataset = Nothing
            pEnv = Nothing

        End Try

    End Sub
End Class
End Namespace
