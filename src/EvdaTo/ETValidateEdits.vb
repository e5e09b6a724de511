' A map editing command that runs a validation pass over every feature class in the current edit
' layer as a single undoable editor operation. Its enabled state comes only from the "Move Corner
' North East" button permission, read in OnStartEditing and OnStopEditing. Both the Enabled
' property and OnCreate report it. OnClick starts an editor operation, hands the feature class to
' the shared runner, redraws the dataset's full extent, closes the operation and refreshes the
' attribute table. If anything throws while the operation is open, the operation is aborted.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI

Imports GenFunRuntime
Imports Support

Namespace EvdaTo
<ComClass(ETValidateEdits.ClassId, ETValidateEdits.InterfaceId, ETValidateEdits.EventsId), _
  ProgId("RenveTia10.ETValidateEdits")> _
Public NotInheritable Class ETValidateEdits : Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand


#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class
    ' and its COM interfaces. If you change them, existing
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "c2affcd5-ed6e-4520-b8fb-aa5541e90d7d"
    Public Const InterfaceId As String = "a67c2f85-270f-4697-9fc2-7b73dd147888"
    Public Const EventsId As String = "94e377d8-e367-4a87-8b49-f7d82b18ea85"
#End Region

#Region "Class Instance Declarations"
    Private m_pEditor As IEditor
    ''' <summary>
    ''' Declared WithEvents so that the assignment in OnCreate hooks the start and stop editing
    ''' handlers, which are the only writers of the enabled flag.
    ''' </summary>
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    ''' <summary>
    ''' Enabled returns this flag. It stays False unless m_pEditorEvents_OnStartEditing sets it from the
    ''' "Move Corner North East" permission.
    ''' </summary>
    Private m_boolAutoMoveNEPnt As Boolean
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The tripled braces yield literal braces around the type's GUID under
        ' HKEY_CLASSES_ROOT\CLSID.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    ' Class constructor
    Public Sub New()
        MyBase.New()

        MyBase.m_category = "Edit Tools" 'localizable text
        MyBase.m_caption = ImageResources.strValidateEdits
        MyBase.m_message = ImageResources.strValidateEdits
        MyBase.m_toolTip = ImageResources.strValidateEdits
        MyBase.m_name = ImageResources.strValidateEdits
        MyBase.m_helpID = 1001
        MyBase.m_helpFile = MapSession.HelpFilePath

        MyBase.m_checked = False

    End Sub

#Region "Overridden Class Methods"

    ' Occurs when this command is created
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            'Disable if it is not ArcMap
            If hook Is Nothing Then
                Return
            End If

            If TypeOf hook Is IMxApplication Then
                MapSession.MxApplication = CType(hook, IMxApplication)
                'Get the Editor Utility Object
                m_pEditor = EditorAccess.GetEditor()
                m_pEditorEvents = CType(m_pEditor, Editor)
                ' At creation the flag still holds its default False unless an editing event has
                ' already fired, so the command starts disabled.
                MyBase.m_enabled = m_boolAutoMoveNEPnt
            Else
                MyBase.m_enabled = False
            End If
        Catch ex As Exception
            Dim Msg As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly, "Edit Tools")
        End Try

    End Sub

    ''' <summary>
    ''' This returns the permission flag directly, not MyBase.m_enabled, so the value set in
    ''' OnCreate is overridden once the flag changes.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_boolAutoMoveNEPnt
        End Get
    End Property

    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing

        Try

            ' Both editing events query the same permission. Here a failure forces the command
            ' off.
            m_boolAutoMoveNEPnt = GeoHelper.GetButtonPermissions("Move Corner North East")

        Catch ex As Exception
            m_boolAutoMoveNEPnt = False
            Dim Msg As MsgBoxResult = MsgBox("Error In Button Permissions." & vbCr _
                    & "Error Number " & Err.Number & vbCr _
                    & "Error Description: " & Err.Description & vbCr _
                    & "Error in Source: " & Err.Source & vbCr _
                     & "Event GetDocumentPermissions", MsgBoxStyle.OkOnly)
        End Try

    End Sub

    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing

        Try

            ' If this call throws, the flag keeps whatever value it held before.
            m_boolAutoMoveNEPnt = GeoHelper.GetButtonPermissions("Move Corner North East")

        Catch ex As Exception
            MsgBox("Error In Button Permissions." & vbCr _
                    & "Error Number " & Err.Number & vbCr _
                    & "Error Description: " & Err.Description & vbCr _
                    & "Error in Source: " & Err.Source & vbCr _
                     & "Event GetDocumentPermissions", MsgBoxStyle.OkOnly)
        End Try

    End Sub
    Public Overrides Sub OnClick()
        Dim pApp As IApplication
        Dim pMxDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pEnv As IEnvelope
        Dim pFLayer As IFeatureLayer = Nothing
        Dim pFClass As IFeatureClass
        Dim pGeoDataset As IGeoDataset
        Dim pMouseCursor As IMouseCursor
        Dim pEditLayers As IEditLayers = Nothing
        Dim pInvalidArea As ESRI.ArcGIS.Geodatabase.IInvalidArea
        Dim bOK As Boolean
        Dim bOpStarted As Boolean = False
        Try
            ' The shared runner is created lazily and reused for later clicks.
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New TGTEGenFunRun
            pApp = CType(MapSession.MxApplication, IApplication)
            pMxDoc = CType(pApp.Document, IMxDocument)
            pMap = pMxDoc.FocusMap
            pEnv = pMxDoc.ActiveView.Extent

            pEditLayers = CType(m_pEditor, IEditLayers)
            pFLayer = pEditLayers.CurrentLayer
            pFClass = pFLayer.FeatureClass
            pGeoDataset = CType(pFClass, IGeoDataset)

            ' Set up an invalid area to handle screen refresh
            pInvalidArea = New ESRI.ArcGIS.Carto.InvalidArea
            pInvalidArea.Display = m_pEditor.Display

            'Display a wait cursor
            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)

            ' bOpStarted is True only between StartOperation and StopOperation. The Catch aborts
            ' only inside that span.
            m_pEditor.StartOperation()
            bOpStarted = True

            ' The dataset's whole extent is queued for redraw rather than the visible extent, so
            ' every changed feature repaints.
            bOK = MapSession.GenFunRunner.ET_ValidateEdits(pFClass, CType(MapSession.MxApplication, AppRef))
            'Refresh the map window
            pInvalidArea.Add(pGeoDataset.Extent)
            pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)

            m_pEditor.StopOperation(ImageResources.strEditValidateEdits)
            bOpStarted = False
            TableRefresher.ET_RefreshTable(pFLayer)

        Catch ex As Exception
            MsgBox("Error In Button Permissions." & vbCr _
                   & "Error Number " & Err.Number & vbCr _
                   & "Error Description: " & Err.Description & vbCr _
                   & "Error in Source: " & Err.Source & vbCr _
                    & "Event OnClick VALIDATE", MsgBoxStyle.OkOnly)
            ' Aborting undoes whatever the validation pass changed before the error.
            If bOpStarted Then m_pEditor.AbortOperation()
        Finally
            ' The document, map and edit-layer references are released as COM objects on every
            ' path. The remaining locals are only cleared.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pEditLayers)

            pFLayer = Nothing
            pInvalidArea = Nothing
            pMouseCursor = Nothing
            pFClass = Nothing
            pGeoDataset = Nothing
            pEnv = Nothing
        End Try
    End Sub
#End Region

End Class
End Namespace
