' Densifies the selected features of the editor's current layer using two tolerances the user
' confirms in a dialog. OnCreate records the application and the editor; the start- and
' stop-editing events refresh m_bEnabled from an extension check, which the Enabled property
' returns. OnClick collects the map and layer spatial references, a cursor over the selection and
' the tolerances, then runs MapSession.GenFunRunner.ET_Densify inside one editor operation,
' invalidates the layer's extent and refreshes its table. An exception raised while that operation
' is open aborts it, so the edits are either committed as one undo step or dropped.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports Support

Namespace EvdaTo
<ComClass(ValsaDexCommand.ClassId, ValsaDexCommand.InterfaceId, ValsaDexCommand.EventsId)> _
<ProgId("RenveTia10.ValsaDexCommand")> _
Public NotInheritable Class ValsaDexCommand
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "class GUID"
#Region "class GUID"
    Public Const ClassId As String = "3c1a10e9-57aa-4512-ae29-7a5ac62a54b2"
    Public Const InterfaceId As String = "8ea0e22a-bce0-4bfd-8f26-a08748e98425"
    Public Const EventsId As String = "d83b1944-986d-4ee1-94f3-05fe19721f92"
#End Region
#End Region

    ''' <summary>
    ''' Set in OnCreate and used in OnClick for the current layer, the display and the edit
    ''' operation.
    ''' </summary>
    Private m_pEditor As IEditor
    ''' <summary>
    ''' The same editor typed as Editor and declared WithEvents so the start- and stop-editing
    ''' handlers below receive events.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' Backing value of Enabled; it stays False until an editing event runs the extension check.
    ''' </summary>
    Private m_bEnabled As Boolean

#Region "Register/Unregister Functions"

    Sub New()
        m_category = ResourceStrings.GetString(71)
        m_caption = ResourceStrings.GetString(12344)
        m_message = ResourceStrings.GetString(12574)
        m_toolTip = ResourceStrings.GetString(12574)
        m_name = ResourceStrings.GetString(12627)
        m_helpID = 1010  'assign number as used in .chm
        m_helpFile = MapSession.HelpFilePath
        ' A plain command, so it is never shown as pressed.
        m_checked = False
    End Sub

    <ComVisible(False)> _
    <ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComVisible(False)> _
    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' Registers under a key built from resource template 1 and the class GUID; unregistration
    ''' formats the same key so both agree.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim strRegisterType As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(strRegisterType)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim strRegisterType As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(strRegisterType)
    End Sub

#End Region

    ''' <summary>
    ''' m_enabled copies the still-default False here; the overridden Enabled property reads
    ''' m_bEnabled, so later editing events control availability.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If hook Is Nothing Then Exit Sub
            If TypeOf hook Is IMxApplication Then
                MapSession.MxApplication = CType(hook, IMxApplication)

                m_pEditor = EditorAccess.GetEditor()
                m_pEditorEvents = CType(m_pEditor, ESRI.ArcGIS.Editor.Editor)

                m_enabled = m_bEnabled
            Else
                m_enabled = False
            End If

        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(71))
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_bEnabled
        End Get

    End Property

    ''' <summary>
    ''' Both editing events use the same check, resource 4537, so the flag follows the extension at
    ''' each start and stop; here an exception disables the command.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        Try
            'Get the Enabled state
            m_bEnabled = GeoHelper.GetExtCheck(ResourceStrings.GetString(4537))

        Catch ex As Exception
            m_bEnabled = False
            MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & _
                   ResourceStrings.GetString(352) & Err.Description & _
                   ResourceStrings.GetString(357) & Err.Source & _
                   ResourceStrings.GetString(4546), MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the stop handler, an exception here leaves m_bEnabled at its previous value.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Try
            'Get the Enabled state
            m_bEnabled = GeoHelper.GetExtCheck(ResourceStrings.GetString(4537))


        Catch ex As Exception
            MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & _
                   ResourceStrings.GetString(352) & Err.Description & _
                   ResourceStrings.GetString(357) & Err.Source & _
                   ResourceStrings.GetString(4629), MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' The checks before StartOperation all exit without opening an edit operation, so cancelling
    ''' or bad input changes no data.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim lCounter As Integer
        Dim pMxDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pEditLayers As IEditLayers = Nothing
        Dim pEnvelope As IEnvelope
        Dim pActiveFC As IFeatureClass
        Dim pFeatCursor As IFeatureCursor = Nothing
        Dim pFeatureLayer As IFeatureLayer
        Dim pGeoDataset As IGeoDataset
        Dim pInvalidArea As IInvalidArea
        Dim pMSMouseCursor As IMouseCursor
        Dim pfrmGenParam As DualInputDialog
        Dim bSegEach As Boolean
        Dim bRes As Boolean
        Dim dTol1 As Double
        Dim dTol2 As Double
        Dim sDenTols As String
        Dim pSpatRef As ISpatialReference
        Dim pSpatRef1 As ISpatialReference
        Dim pApp As IApplication
        Dim pAppRef As AppRef
        Dim bInOperation As Boolean

        Try
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If

            pApp = MapSession.MxApplication
            pMxDoc = pApp.Document
            pMap = pMxDoc.FocusMap
            'map SpatRef
            pSpatRef = pMap.SpatialReference
            pEnvelope = pMxDoc.ActiveView.Extent
            pEditLayers = m_pEditor
            ' With no current layer the next line throws, and the Catch below shows the error
            ' message.
            pFeatureLayer = pEditLayers.CurrentLayer
            pActiveFC = pFeatureLayer.FeatureClass
            pGeoDataset = pActiveFC
            'Layer Spatial Ref
            pSpatRef1 = pGeoDataset.SpatialReference

            ' A Nothing cursor means there is no selection to work on; the user is told and the
            ' command stops before the dialog is shown. lCounter is passed both here and to
            ' ET_Densify.
            pFeatCursor = GeoHelper.GetSelectedFeatures(lCounter, pSpatRef1, pFeatureLayer, ResourceStrings.GetString(287))
            If pFeatCursor Is Nothing Then
                MsgBox(ResourceStrings.GetString(12247), MsgBoxStyle.OkOnly, Nothing)

                Exit Sub
            End If

            pfrmGenParam = New DualInputDialog

            'default setting
            dTol1 = SettingsAccessor.Settings.DenTol1
            dTol2 = SettingsAccessor.Settings.DenTol2
            bSegEach = SettingsAccessor.Settings.GenParEach

            ' The dialog is pre-filled with the saved tolerances and returns both values in one
            ' string joined by the separator in resource 12401. For example, entering 0.5 and 0
            ' gives 0.5, the separator, then 0, which Split turns into elements 0 and 1.
            sDenTols = pfrmGenParam.getModalResult(ResourceStrings.GetString(12344), CStr(dTol1), CStr(dTol2), _
                                          ResourceStrings.GetString(12359), ResourceStrings.GetString(12382), _
                                          ResourceStrings.GetString(6825), ResourceStrings.GetString(6825), False, False, pEnvelope)

            ' Each part is checked with IsNumeric before CDbl, so text such as an empty field
            ' shows a message and leaves instead of throwing.
            If IsNumeric(Split(sDenTols, ResourceStrings.GetString(12401))(0)) Then
                dTol1 = CDbl(Split(sDenTols, ResourceStrings.GetString(12401))(0))
            Else
                MsgBox(ResourceStrings.GetString(12404), MsgBoxStyle.OkOnly, Nothing)

                Exit Sub
            End If
            If IsNumeric(Split(sDenTols, ResourceStrings.GetString(12401))(1)) Then
                dTol2 = CDbl(Split(sDenTols, ResourceStrings.GetString(12401))(1))
            Else
                MsgBox(ResourceStrings.GetString(12404), MsgBoxStyle.OkOnly, Nothing)

                Exit Sub
            End If

            ' The first tolerance must be above zero while the second may be zero: 1 and 0 pass,
            ' but 0 and 1 or 1 and -1 are rejected.
            If dTol1 <= 0# Or dTol2 < 0# Then
                MsgBox(ResourceStrings.GetString(12453), MsgBoxStyle.OkOnly, Nothing)
                Exit Sub
            End If

            ' Collects the area to redraw on the editor's display; ET_Densify receives it, and the
            ' layer's extent is added afterwards.
            pInvalidArea = New InvalidArea
            pInvalidArea.Display = m_pEditor.Display

            pMSMouseCursor = New MouseCursor
            pMSMouseCursor.SetCursor(2)

            ' bInOperation records that an operation is open, so the Catch aborts only an
            ' operation that has actually been started.
            m_pEditor.StartOperation()
            bInOperation = True

            pAppRef = MapSession.MxApplication

            bRes = MapSession.GenFunRunner.ET_Densify(pFeatCursor, _
                                        ResourceStrings.GetString(12540), _
                                        dTol1, dTol2, _
                                        pSpatRef1, pSpatRef, _
                                        lCounter, pInvalidArea _
                                        , pAppRef)
            ' Invalidating the whole dataset extent in all screen caches makes every changed
            ' feature redraw, wherever ET_Densify moved vertices.
            pInvalidArea.Add(pGeoDataset.Extent)
            pInvalidArea.Invalidate(ESRI.ArcGIS.Display.esriScreenCache.esriAllScreenCaches)
            ' Commits all densify edits as one undo step named by resource 12553; clearing the
            ' flag afterwards stops a later failure, such as in the table refresh, from aborting a
            ' closed operation.
            m_pEditor.StopOperation(ResourceStrings.GetString(12553))
            bInOperation = False
            TableRefresher.ET_RefreshTable(pFeatureLayer)
        Catch ex As Exception
            If bInOperation Then m_pEditor.AbortOperation()
            MsgBox(ResourceStrings.GetString(339) & CStr(Err.Number) & _
                           ResourceStrings.GetString(352) & Err.Description & _
                           ResourceStrings.GetString(357) & Err.Source & _
                           ResourceStrings.GetString(4329), MsgBoxStyle.OkOnly, Nothing)

        Finally
            ' The Finally also runs on the early Exit Sub paths, so the document, map and cursor
            ' references are released on every path.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pFeatCursor)
            pFeatureLayer = Nothing
            pInvalidArea = Nothing
            pMSMouseCursor = Nothing
            pActiveFC = Nothing
            pGeoDataset = Nothing
            pEnvelope = Nothing
        End Try

    End Sub

End Class
End Namespace
