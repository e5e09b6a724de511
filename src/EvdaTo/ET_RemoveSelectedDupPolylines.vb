Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Support

Namespace EvdaTo
''' <summary>
''' This is a command that runs directly on click, without tracking. It removes duplicate polylines
''' among the selected features of the current edit layer as one undoable edit operation. The Guid
''' must equal ClassId.
''' </summary>
<ComClass(ETRemoveSelectedDupPolylines.ClassId, ETRemoveSelectedDupPolylines.InterfaceId, ETRemoveSelectedDupPolylines.EventsId), _
ProgId("RenveTia10.ETRemoveSelectedDupPolylines") _
 > Public NotInheritable Class ETRemoveSelectedDupPolylines
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "718c6b92-46a7-451f-846f-fd01db5dc349"
    Public Const InterfaceId As String = "aabb8b05-fd15-451b-8067-ab24572c47c3"
    Public Const EventsId As String = "ea1cc2e1-ddf6-432c-87fb-b79529544878"
#End Region

#Region "Class Instance Counting"
    ''' <summary>
    ''' Weak references record each instance without keeping it alive. The list is shared, so
    ''' additions are made under SyncLock.
    ''' </summary>
    Private Shared m_cInstances As New System.Collections.Generic.List(Of WeakReference)
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim strCAT As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(strCAT)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim strCAT As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(strCAT)
    End Sub
#End Region


    Private pCurrentEditor As IEditor
    ' Declare new editor object with events
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    Private m_bEnabled As Boolean

#Region "Class Constructor"
    Public Sub New()
        MyBase.New()

        SyncLock ETRemoveSelectedDupPolylines.m_cInstances
            ' Add a new weak reference to this instance.  Note that
            ' m_cInstances is a shared member.
            ETRemoveSelectedDupPolylines.m_cInstances.Add(New WeakReference(Me))
        End SyncLock

        m_category = ResourceStrings.GetString(71)  '  localizable text
        m_caption = ResourceStrings.GetString(14653)  '  localizable text
        m_message = ResourceStrings.GetString(14688)  '  localizable text
        m_toolTip = ResourceStrings.GetString(14688)  '  localizable text
        m_name = ResourceStrings.GetString(14759)   '  unique ID for the currrent Extension housing this command
        ''' HelpID
        m_helpID = 1033
        ''' Help
        m_helpFile = MapSession.HelpFilePath
        ' The command starts unpressed.
        m_checked = False
    End Sub
#End Region

    '''<summary>
    ''' Enable the Command according to the Edit State
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object) ''' Obligatory Member
        Try

            If Not (hook Is Nothing) Then
                ' Validate that we are in ArcMap 
                If TypeOf hook Is IMxApplication Then
                    ''Holds a reference to the application object
                    MapSession.MxApplication = CType(hook, IMxApplication)

                    ''Call up the ArcGIS Editor and set it equal to the current IEditor2 object
                    pCurrentEditor = EditorAccess.ETGetEditor()

                    'Set the CurrentEditor Object equal to the EditorExtension created above
                    Me.m_pEditorEvents = pCurrentEditor
                    ' This copies m_bEnabled as it stands now. The Enabled property below reads
                    ' m_bEnabled directly, so m_enabled does not drive the button.
                    Me.m_enabled = m_bEnabled 'Share the ArcMap Editor Extension if it's Enabled

                Else
                    m_enabled = False
                End If
            End If
        Catch ex As Exception
            Dim dummy As MsgBoxResult
            dummy = MsgBox(Err.Description, , ResourceStrings.GetString(71))

            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' The button state follows the last edit-state check, and is False after a failed start check.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bEnabled
        End Get
    End Property

    Private Sub CheckEdit_State_Started() Handles m_pEditorEvents.OnStartEditing
        ' -- Called for the OnEditorStartedEditingClass event
        Try
            ''Enable or Disable the Control according to the current Edit State
            m_bEnabled = GeoHelper.ETGetEditState(ResourceStrings.GetString(3078))

        Catch ex As Exception
            m_bEnabled = False
            Dim dummy As MsgBoxResult
            dummy = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546), , Nothing)
        End Try
    End Sub

    Private Sub CheckEdit_State_Stopped() Handles m_pEditorEvents.OnStopEditing
        Try
            ''Enable or Disable the Control according to the current Edit State
            m_bEnabled = GeoHelper.ETGetEditState(ResourceStrings.GetString(3078))
        Catch ex As Exception

            Dim dummy As MsgBoxResult
            dummy = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629), , Nothing)
        End Try
    End Sub

    Public Overrides Sub OnClick()

        Dim pMxDoc As IMxDocument = Nothing
        Dim pApp As IApplication
        Dim pMap As IMap = Nothing
        Dim lrCount As Integer
        Dim pEnvelope As IEnvelope
        Dim pEditLayer As IEditLayers = Nothing
        Dim pLayer As IFeatureLayer
        Dim pFclass As IFeatureClass
        Dim pGeoDataSet As IGeoDataset
        Dim pMouseCursor As IMouseCursor
        Dim pDirResolver As IFeatureCursor = Nothing
        Dim pSpatRef As ISpatialReference
        Dim pInvalidArea As IInvalidArea = Nothing
        Dim bResult As Boolean
        Dim bOpStarted As Boolean = False
        Try
            ' The runner is created on first use and shared through MapSession with the
            ' redundant-node tool.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRun
            End If

            pApp = MapSession.MxApplication
            pMxDoc = pApp.Document
            pMap = pMxDoc.FocusMap
            pEnvelope = pMxDoc.ActiveView.Extent

            ' The editor cached in OnCreate is used here, so the command relies on OnCreate having
            ' received an ArcMap application hook.
            pEditLayer = pCurrentEditor

            'get current editor layer name
            pLayer = pEditLayer.CurrentLayer
            pFclass = pLayer.FeatureClass
            pGeoDataSet = pFclass
            pSpatRef = pGeoDataSet.SpatialReference


            pDirResolver = GeoHelper.GetSelectedFeatures(lrCount, pSpatRef, pLayer, ResourceStrings.GetString(287))

            ' With no cursor, a message is shown and the command exits before StartOperation, so
            ' no empty undo entry is created.
            If (pDirResolver Is Nothing) Then
                MsgBox(ResourceStrings.GetString(13671))
                Exit Sub
            End If

            pInvalidArea = New InvalidArea
            'Initialize invalid area dislay's screen display of the edit window
            pInvalidArea.Display = pCurrentEditor.Display

            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)

            ' The operation opens only after the cursor and invalid area exist. All edits made by
            ' the runner then form one undo step, closed by StopOperation below.
            pCurrentEditor.StartOperation()
            bOpStarted = True

            With MapSession.GenFunRunner
                bResult = .ET_RemoveDupPolylines(pFclass, pDirResolver, lrCount, pInvalidArea, CType(MapSession.MxApplication, AppRef))
            End With
            ' The whole dataset extent is added, so the redraw covers every selected feature
            ' wherever it lies, not just the visible extent.
            pInvalidArea.Add(pGeoDataSet.Extent)
            pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)

            pCurrentEditor.StopOperation(ResourceStrings.GetString(14612))
            bOpStarted = False

            'Refresh Table
            TableRefresher.ET_RefreshTable(pLayer)

        Catch ex As Exception
            If bOpStarted Then
                pCurrentEditor.AbortOperation()
                bOpStarted = False
            End If
            Dim er As String()
            er = New String(6) {}
            er(0) = ResourceStrings.GetString(339)
            er(1) = Err.Number
            er(2) = ResourceStrings.GetString(352)
            er(3) = Err.Description
            er(4) = ResourceStrings.GetString(357)
            er(5) = Err.Source
            er(6) = ResourceStrings.GetString(4329)
            MsgBox(String.Concat(er))
        Finally
            ' Only the document, map and feature cursor go through ETReleaseObject. The other
            ' references are just set to Nothing.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pDirResolver)
            pLayer = Nothing
            pInvalidArea = Nothing
            pMouseCursor = Nothing
            pFclass = Nothing
            pGeoDataSet = Nothing
            pEnvelope = Nothing

        End Try
    End Sub

End Class
End Namespace
