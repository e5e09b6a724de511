' Provides an ArcMap editor command that builds polygons from the layer being edited into a target
' layer the user picks. OnCreate takes the editor and subscribes to its start and stop editing
' events, which set the enabled flag from a license check. OnClick proposes a default target from
' the settings and prompts for the target layer. It reads a value from the target's feature class
' and the priority setting, then runs MapSession.GenFunRunner.ET_BuildPolygonRun inside one edit
' operation. Afterwards the input extent is redrawn and the input layer's table refreshed, and a
' failure aborts the open operation.
Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports Support



Namespace EvdaTo
<ComClass(ETBuildPolygons.ClassId, ETBuildPolygons.InterfaceId, ETBuildPolygons.EventsId), _
ProgId("RenveTia10.ETBuildPolygons")> _
Public NotInheritable Class ETBuildPolygons
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' COM identities used by ComClass; the class GUID also forms the category key in the
    ''' registration functions below.
    ''' </summary>
    Public Const ClassId As String = "72e040b1-5ecc-4845-993d-4dd08b542324"
    Public Const InterfaceId As String = "86e919a4-282c-4d35-b473-d98e9ae53ad7"
    Public Const EventsId As String = "354ad4bd-8fa0-4c89-a2d5-24ceaba75c6f"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs on COM registration and adds the command to the ArcMap command category keyed by
    ''' cConst.cComponentCAD and the class GUID; UnregisterFunction removes the same key.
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

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim sCat As String = String.Format(cConst.cComponentCAD, registerType.GUID)
        MxCommands.Register(sCat)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sCat As String = String.Format(cConst.cComponentCAD, registerType.GUID)
        MxCommands.Unregister(sCat)
    End Sub
#End Region

    ''' <summary>
    ''' Editor obtained once in OnCreate; OnClick uses it for the current layer, the display and the
    ''' edit operation.
    ''' </summary>
    Dim m_editor As IEditor
    ''' <summary>
    ''' Assigning the editor to this WithEvents field subscribes the two editing handlers below.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor
    Dim m_bEnabled As Boolean

    Public Sub New()
        MyBase.New()

        m_category = cConst.csET
        m_caption = cConst.csBuildPolygs
        m_message = cConst.csPromptSelChangedFeatures
        m_toolTip = cConst.csPromptSelChangedFeatures
        m_name = cConst.csBuildPolygsName
        m_helpID = 1002
        m_helpFile = MapSession.HelpFilePath
        m_checked = False
    End Sub


    ''' <summary>
    ''' Only an IMxApplication hook is stored and wired to the editor; any other hook disables the
    ''' command, and a Nothing hook changes nothing.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = CType(hook, IMxApplication)

                    m_editor = EditorAccess.ETGetEditor()
                    m_pEditorEvents = CType(m_editor, Editor)

                    ' m_bEnabled is still False at this point unless an editing event has already
                    ' fired.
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
    ''' Returns the cached flag only. In this file it is written only by m_pEditorEvents_OnStopEditing and
    ''' ETchangedDataStart, so the command stays disabled until one of them sets it.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Enabled = m_bEnabled
        End Get
    End Property
    ''' <summary>
    ''' Stopping editing re-evaluates the same license check, so the command can stay enabled
    ''' outside an edit session; a failing check disables it.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        Try
            m_bEnabled = GeoHelper.CheckLicense(cConst.csOutLinkerActivatedIsSet, False, False)
        Catch
            m_bEnabled = False
            MsgBox(cConst.csErr & Err.Number & cConst.csErrDes & Err.Description & cConst.csErrSours & Err.Source & cConst.csFailOutLinkerData)
            Exit Sub
        End Try
    End Sub ''m_pEditorEvents_OnStopEditing

    ''' <summary>
    ''' On a failing check this handler shows a message but keeps the previous flag.
    ''' </summary>
    Private Sub ETchangedDataStart() Handles m_pEditorEvents.OnStartEditing
        Try
            m_bEnabled = GeoHelper.CheckLicense(cConst.csOutLinkerActivatedIsSet, False, False)
        Catch ex As Exception
            MsgBox(cConst.csErr & Err.Number & cConst.csErrDes & Err.Description & cConst.csErrSours & Err.Source & cConst.csFailOutLinkerDataStart)
            Exit Sub
        End Try
    End Sub ''ETchangedDataStart


    ''' <summary>
    ''' The input is the editor's current layer and the target comes from the prompt. The runner,
    ''' invalid area and StartOperation are all set up before the run, so its edits fall into one
    ''' operation named csBuildPolygs.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pCurrentApp As IApplication
        Dim pMxdocument As IMxDocument = Nothing
        Dim pFocusMap As IMap = Nothing
        Dim pEditorLayers As IEditLayers = Nothing
        Dim pFeatureClass As IFeatureClass
        Dim pEnvGeometry As IEnvelope
        Dim peGeoDatasetSptatialRef As ISpatialReference
        Dim pInvalidArea As IInvalidArea
        Dim pMouseCursor As IMouseCursor
        Dim pGeoDataset As IGeoDataset
        Dim bLastChecked, bPersistFields, bOperationOpen As Boolean
        Dim cNewValue As String
        Dim iPriority As Short
        Dim daCurrentData As Double
        Dim pTargetFeatureLayer As IFeatureLayer
        Dim peForm As PromptDialog
        Dim pInOutLayerName As IFeatureLayer
        Dim pInLayer As IFeatureLayer
        Dim pInLayerName As String
        Try
            If (MapSession.GenFunRunner Is Nothing) Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If

            pCurrentApp = CType(MapSession.MxApplication, IApplication)
            pMxdocument = CType(pCurrentApp.Document, IMxDocument)
            ''Input the Focuse Map
            pFocusMap = pMxdocument.FocusMap

            peGeoDatasetSptatialRef = pFocusMap.SpatialReference
            pEnvGeometry = pMxdocument.ActiveView.Extent

            ''Get Current Dataset EditLayers
            pEditorLayers = CType(m_editor, IEditLayers)
            ' CurrentLayer is the editor's current edit target; it is the input to the run and the
            ' table refreshed at the end.
            pInOutLayerName = pEditorLayers.CurrentLayer

            pFeatureClass = pInOutLayerName.FeatureClass

            bPersistFields = False
            If (pFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon) Then
                bPersistFields = True
            End If

            pGeoDataset = CType(pFeatureClass, IGeoDataset)
            peGeoDatasetSptatialRef = pGeoDataset.SpatialReference

            peForm = New PromptDialog
            ' The prompt's default is the configured source layer. It is replaced by
            ' cConst.csDatabase when it equals csCurrLayer or no layer of that name is in the map,
            ' e.g. a saved name of a removed layer is shown as csDatabase.
            cNewValue = SettingsAccessor.Settings.Source_Layer
            If (cNewValue = cConst.csCurrLayer) Then
                cNewValue = cConst.csDatabase
            End If

            pTargetFeatureLayer = GeoHelper.ETGetLayerByName(cNewValue)
            If (pTargetFeatureLayer Is Nothing) Then
                cNewValue = cConst.csDatabase
            End If

            ''Input the Target Layer Name
            pInLayerName = peForm.getModalResult(cConst.csBuildPolygs, cConst.csSelFeatureLayer, _
                                                cNewValue, pEnvGeometry, cConst.csTarget, False, True)
            ' A target of csCurrLayer is refused with a message before any layer lookup.
            If (pInLayerName = cConst.csCurrLayer) Then
                MsgBox(cConst.csFailNoCurrLayerForPolys)
                Exit Sub
            End If

            ' A non-empty name with no matching layer exits silently. An empty name skips this
            ' check and reaches the lookup below, which shows csFailSelTargetLayer when no layer
            ' comes back.
            If Len(pInLayerName) > 0 Then
                pInLayer = GeoHelper.ETGetLayerByName(pInLayerName)
                If pInLayer Is Nothing Then
                    Exit Sub
                End If
            End If

            pTargetFeatureLayer = GeoHelper.ETGetLayerByName(pInLayerName)
            If (pTargetFeatureLayer Is Nothing) Then
                MsgBox(cConst.csFailSelTargetLayer)
                Exit Sub
            End If

            ' Both values go unchanged to ET_BuildPolygonRun; the first is read from the target
            ' layer's feature class, not from the input.
            daCurrentData = MapHelpers.ETGetCurrentDataFieldSpaceValue(pTargetFeatureLayer.FeatureClass)
            iPriority = SettingsAccessor.Settings.Priority

            ' The invalid area is tied to the editor's display before the run, so regions the
            ' runner adds and the extent added below are redrawn together.
            pInvalidArea = New InvalidArea
            pInvalidArea.Display = m_editor.Display
            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)


            ' bOperationOpen tracks the open operation, so the Catch aborts only one that
            ' StartOperation opened and StopOperation has not yet closed.
            m_editor.StartOperation()
            bOperationOpen = True

            bLastChecked = MapSession.GenFunRunner.ET_BuildPolygonRun(pInOutLayerName, pTargetFeatureLayer, daCurrentData, iPriority, _
                                                                      pInvalidArea, CType(MapSession.MxApplication, AppRef))

            ' The whole input dataset extent is added after the run, and every screen cache is
            ' redrawn.
            pInvalidArea.Add(pGeoDataset.Extent)
            pInvalidArea.Invalidate(ESRI.ArcGIS.Display.esriScreenCache.esriAllScreenCaches)

            m_editor.StopOperation(cConst.csBuildPolygs)
            bOperationOpen = False
            ' Refreshes the input layer's table only after the operation is stopped; on failure
            ' the Catch skips it.
            TableRefresher.ET_RefreshTable(pInOutLayerName)

        Catch ex As Exception
            If bOperationOpen Then m_editor.AbortOperation()
            MsgBox(cConst.csErr & Err.Number & cConst.csErrDes & Err.Description & cConst.csErrSours & Err.Source & cConst.csFailBuildPolygs)
            Exit Sub
        Finally
            ' Runs on every exit, including the early returns after the prompt, and releases the
            ' document and map COM references; m_editor is a field and is kept.
            MapHelpers.ETReleaseObject(pMxdocument)
            MapHelpers.ETReleaseObject(pFocusMap)
            pInOutLayerName = Nothing
            pInvalidArea = Nothing
            pMouseCursor = Nothing
            pFeatureClass = Nothing
            pGeoDataset = Nothing
            pEnvGeometry = Nothing
        End Try
    End Sub ''OnClick
End Class
End Namespace
