Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.CatalogUI
Imports GenFunRuntime
Imports Support


Namespace EvdaTo
''' <summary>
''' Command that works in ArcMap/Map/PageLayout
''' </summary>
<ProgId("RenveTia10.ETCopyFromLayerCommand"), _
 ComClass(ETCopyFromLayerCommand.ClassId, ETCopyFromLayerCommand.InterfaceId, ETCopyFromLayerCommand.EventsId)> _
Public NotInheritable Class ETCopyFromLayerCommand
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "bcdc04a4-43be-4a74-986b-67eec9a9cc3f"
    Public Const InterfaceId As String = "7db66b0d-ada6-409b-a397-45a6bac2dc09"
    Public Const EventsId As String = "c9d4827c-981f-49c8-8766-4c85cb5f9a3d"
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
        ' The category ID is built by inserting this class's GUID into a resource format string.
        ' Unregistration must build the same string.
        Dim catID As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(catID)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim catID As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(catID)
    End Sub

#End Region

#Region "Define Variables"

    Private m_pEditor As IEditor
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor  'NOTE: to get access to editor events we need to declare WithEvents
    Private m_bEnable As Boolean

#End Region

#Region "Constructor"
    Public Sub New()
        MyBase.New()

        m_category = ResourceStrings.GetString(71)
        m_caption = ResourceStrings.GetString(12098)                ' caption for the button and menu item.  
        m_message = ResourceStrings.GetString(12129)
        m_toolTip = ResourceStrings.GetString(12129)      'localizable text 
        m_name = ResourceStrings.GetString(12202)   'normaly unique name. When substituting this example code, give the command a unique name.
        m_helpID = 1022         ' Asigns an unique ID number to each comand button on the toolbar
        m_helpFile = MapSession.HelpFilePath
        m_checked = False

    End Sub

#End Region

#Region "Overridden Class Methods"

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = hook
                    m_pEditor = EditorAccess.GetEditor()
                    ' Assigning the editor to the WithEvents field is what connects
                    ' m_pEditorEvents_OnStartEditing. Without it the command would never become
                    ' enabled.
                    m_pEditorEvents = m_pEditor
                    AddHandler CType(CType(hook, IApplication).Document, IDocumentEvents_Event).NewDocument, AddressOf SetButtonEnable

                    'Disable if it is not ArcMap
                    m_enabled = m_bEnable

                Else
                    m_enabled = False
                End If

                Return

            End If

        Catch ex As Exception
            Dim myMsg As MsgBoxResult = MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(71))
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' The button state comes from this override, not from m_enabled. m_bEnable stays False
            ' until editing has started and the extension license check has passed.
            Return m_bEnable
        End Get
    End Property

    Private Sub SetButtonEnable()
        Try
            m_bEnable = GeoHelper.CheckLicense(ResourceStrings.GetString(4537))
        Catch ex As Exception
            m_bEnable = False
            Dim mymes As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4546))
        End Try
    End Sub

    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Try
            'Here we know user clicked "Start Editing" button in Editing Toolbar of ArcMap
            m_bEnable = GeoHelper.CheckLicense(ResourceStrings.GetString(4537))

        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4629))

        End Try
    End Sub

    Public Overrides Sub OnClick()
        Dim vChangeCount As Integer
        Dim pDocument As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pELayers As IEditLayers = Nothing
        Dim pFeatureLayer As IFeatureLayer
        Dim pEnvelope As IEnvelope
        Dim pFeatureClass As IFeatureClass
        Dim pGeoDataset As IGeoDataset
        Dim inv As IInvalidArea
        Dim pCursor As IMouseCursor
        Dim ok As Boolean
        Dim bBuffered As Boolean
        Dim pGeoDialogWS As PromptDialog
        Dim sPlLine As String
        Dim sPlPoly As String
        Dim sPl2Pg As String
        Dim sPriority As String
        Dim sSourceLayer As String
        Dim dDefaultBuffer As Double
        Dim sFeatureLayer As String
        Dim pFromFeatureLayer As IFeatureLayer
        Dim pApp As IApplication
        Dim pSpRefFrom As ISpatialReference
        Dim pSpRefTo As ISpatialReference
        Dim drValue As Double
        Dim bOperationStarted As Boolean = False

        Try

            'Make a version of the ET_GeoProcessor
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New TGTEGenFunRunClass

            pApp = MapSession.MxApplication
            pDocument = pApp.Document
            pMap = pDocument.FocusMap

            pSpRefTo = pMap.SpatialReference
            pEnvelope = pDocument.ActiveView.Extent

            pELayers = m_pEditor

            pFeatureLayer = pELayers.CurrentLayer
            pFeatureClass = pFeatureLayer.FeatureClass

            'Variables to keep track if result of copy selected from layer should be added to map
            ok = False
            bBuffered = False
            ' Only a polygon target layer can receive buffered polylines. Point and line targets
            ' skip the buffer prompt entirely.
            If pFeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then bBuffered = True

            ' This dataset belongs to the edited layer and is kept after pFeatureClass is switched
            ' to the source. Its extent is what gets redrawn after the copy.
            pGeoDataset = pFeatureClass
            pSpRefFrom = pGeoDataset.SpatialReference

            pGeoDialogWS = New PromptDialog

            'Get the source layer from the settings
            sFeatureLayer = SettingsAccessor.Settings.Source_Layer

            'If this is a new Settings setup, force to default
            If sFeatureLayer = ResourceStrings.GetString(11217) Then sFeatureLayer = ResourceStrings.GetString(11258)

            sFeatureLayer = pGeoDialogWS.getModalResult(ResourceStrings.GetString(11898), ResourceStrings.GetString(9625), sFeatureLayer, pEnvelope, ResourceStrings.GetString(4084), False, True)
            If Len(sFeatureLayer) > 0 Then
                pFromFeatureLayer = GeoHelper.ETGetLayerByName(sFeatureLayer)
                ' If the typed name matches no layer, the command quits before the setting is
                ' changed or saved.
                If pFromFeatureLayer Is Nothing Then Exit Sub
                'Change the setting
                SettingsAccessor.Settings.Source_Layer = sFeatureLayer
            Else
                SettingsAccessor.Settings.Source_Layer = ResourceStrings.GetString(4059)
            End If
            ' The choice is saved before the checks below, so a rejected layer name still persists
            ' for the next run.
            SettingsAccessor.Settings.Save()
            'Double-check the name
            sSourceLayer = SettingsAccessor.Settings.Source_Layer
            If sSourceLayer = ResourceStrings.GetString(11217) Then
                Dim sres As MsgBoxResult = MsgBox(ResourceStrings.GetString(11314))
                Exit Sub
            End If

            ' The layer is looked up again by the saved name, which also covers the empty-input
            ' branch that stored a fixed value.
            pFromFeatureLayer = GeoHelper.ETGetLayerByName(sSourceLayer)
            If pFromFeatureLayer Is Nothing Then
                Dim sres As MsgBoxResult = MsgBox(ResourceStrings.GetString(4093))
                Exit Sub
            End If

            'Make sure you are not coyping from and to the same layer
            If pFromFeatureLayer.Name = pFeatureLayer.Name Then
                MsgBox(ResourceStrings.GetString(11925))
                Exit Sub
            End If

            ' From here on pFeatureClass is the source layer's class. The polyline test below is
            ' about the source geometry.
            pFeatureClass = pFromFeatureLayer.FeatureClass

            sPlLine = SettingsAccessor.Settings.Pl_PolylineAction
            sPlPoly = SettingsAccessor.Settings.Pl_PolygonAction
            sPl2Pg = SettingsAccessor.Settings.Polyline_To_Polygon
            sPriority = SettingsAccessor.Settings.Priority
            dDefaultBuffer = SettingsAccessor.Settings.Buffer_Distance

            'Buffer the from polylines if copying to polygons 
            If bBuffered Then
                ' The buffer prompt appears only when the target is polygon, the source is
                ' polyline, and the Polyline_To_Polygon setting selects buffering.
                If pFeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline Then
                    'Check to see if they want to buffer the from polylines if copying to polygons 
                    If sPl2Pg = ResourceStrings.GetString(9084) Then
                        'Get the width or height from the default
                        Dim BufferDialog As NumericInputForm
                        BufferDialog = New NumericInputForm
                        'Get the input distance
                        drValue = BufferDialog.getModalResult(ResourceStrings.GetString(6794), dDefaultBuffer, ResourceStrings.GetString(6825), False, pEnvelope)
                        ' A zero or negative distance aborts before StartOperation, so no edit
                        ' operation is left open. The new distance is stored in settings, but this
                        ' method does not save it again.
                        If drValue > 0 Then
                            dDefaultBuffer = drValue
                            SettingsAccessor.Settings.Buffer_Distance = dDefaultBuffer
                        Else
                            'This option is seting width and height of placed polygons to a custom distance
                            MsgBox(ResourceStrings.GetString(6834))
                            Exit Sub
                        End If
                    End If
                End If
            End If

            inv = New InvalidArea
            inv.Display = m_pEditor.Display

            pCursor = New MouseCursor
            pCursor.SetCursor(2)

            ' Everything the copy changes is grouped into one edit operation, so it can be undone
            ' as a single step.
            m_pEditor.StartOperation()
            bOperationStarted = True

            'Read the settings for the AddressOver
            Dim bUseAddressOver As Boolean = SettingsAccessor.Settings.AddressOver

            ok = MapSession.GenFunRunner.ET_CopySelectedFromLayer(pFeatureLayer, pFromFeatureLayer.Name, inv, Nothing, sPlLine, sPlPoly, sPl2Pg, sPriority, dDefaultBuffer, CType(MapSession.MxApplication, AppRef), bUseAddressOver, vChangeCount)

            'Take care of zooming in problem
            inv.Add(pGeoDataset.Extent)
            inv.Invalidate(esriScreenCache.esriAllScreenCaches)
            ' The operation name shown in the undo list comes from the resource string.
            m_pEditor.StopOperation(ResourceStrings.GetString(12067))
            bOperationStarted = False


            'Refresh the table if it is visible, if the window is closed, do nothing
            TableRefresher.ET_RefreshTable(pFeatureLayer)

        Catch ex As Exception
            If bOperationStarted Then
                bOperationStarted = False
                m_pEditor.AbortOperation()
            End If
            Dim sExceptionMsg As MsgBoxResult = MsgBox(ResourceStrings.GetString(339) & Err.Number & ResourceStrings.GetString(352) & Err.Description & ResourceStrings.GetString(357) & Err.Source & ResourceStrings.GetString(4329))
        Finally
            ' The document and map are released as COM objects. The other references are only set
            ' to Nothing.
            MapHelpers.ETReleaseObject(pDocument)
            MapHelpers.ETReleaseObject(pMap)
            pFeatureLayer = Nothing
            inv = Nothing
            pCursor = Nothing
            pFeatureClass = Nothing
            pGeoDataset = Nothing
            pEnvelope = Nothing
        End Try
    End Sub

#End Region

End Class
End Namespace
