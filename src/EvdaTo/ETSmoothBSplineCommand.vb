' Adds an ArcMap command that smooths the selected features of the editor's current layer with a
' B-spline routine run by the GenFunRuntime runner. OnCreate takes the ArcMap application and the
' editor, whose start- and stop-editing events refresh a license flag that alone decides Enabled.
' OnClick reads the selection and asks for a smoothness and a freedom value through a combo
' prompt. It then clamps and saves both values, runs the smoothing inside one edit operation and
' redraws the layer. The shared MapSession object carries the application and the runner between
' this command and the helper code.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display

Imports GenFunRuntime
Imports Support


Namespace EvdaTo
''' <summary>
''' Exposed to COM under this ProgId and the three GUIDs below.
''' </summary>
<ProgId("RenveTia10.ETSmoothBSplineCommand")> _
<ComClass(ETSmoothBSplineCommand.ClassId, ETSmoothBSplineCommand.InterfaceId, ETSmoothBSplineCommand.EventsId)> _
Public NotInheritable Class ETSmoothBSplineCommand
    Inherits BaseCommand

#Region "COM GUIDs"
    ' These GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "36d69998-71b3-475d-872f-8e1731945485"
    Public Const InterfaceId As String = "24424c0c-e8a4-45ec-85d7-4ab854585698"
    Public Const EventsId As String = "a30c236a-75f5-4ee1-a3df-12835ccb6c9a"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called when the assembly is registered for COM; it adds the class to the ArcMap command
    ''' category.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

    End Sub

    ''' <summary>
    ''' The doubled braces in the format string give literal braces, so the key reads
    ''' HKEY_CLASSES_ROOT\CLSID\{guid} with the type's GUID inside.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As System.Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As System.Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region


    ''' <summary>
    ''' Set in OnCreate and used by OnClick for the edit layers, the display and the edit operation;
    ''' it stays Nothing if the hook was not an ArcMap application.
    ''' </summary>
    Dim pEditor As IEditor

    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.

    '系统变量
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' False until an editing event runs the license check, so the command starts disabled after
    ''' creation.
    ''' </summary>
    Private m_EditorEnabled As Boolean
    Public Sub New()
        MyBase.New()
        m_category = GC.nortenix_category
        m_caption = GC.nortenix_Es_BSmooth
        m_message = GC.nortenix_Es_BSmooth_Msg
        m_toolTip = GC.nortenix_Es_BSmooth_Msg
        m_name = GC._nortenix_Es_BSmooth
        m_helpID = 1011
        m_helpFile = MapSession.HelpFilePath
        m_checked = False
    End Sub

    ''' <summary>
    ''' Assigning the editor to the WithEvents field is what connects OpenRegistry and ETReadLicence
    ''' to its events.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not (hook Is Nothing) Then
                Dim flag As Boolean = TypeOf hook Is IMxApplication
                If flag Then
                    MapSession.MxApplication = CType(hook, IMxApplication)
                    pEditor = EditorAccess.GetEditor()
                    m_pEditorEvents = CType(pEditor, Editor)
                    ' m_enabled is set here, but the overridden Enabled below reads the license
                    ' flag directly.
                    m_enabled = m_EditorEnabled
                Else
                    m_enabled = False
                End If
            End If
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, GC.nortenix_category)
        End Try
    End Sub

    ''' <summary>
    ''' This follows the latest license check rather than whether an edit session is open.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_EditorEnabled
        End Get
    End Property

    ''' <summary>
    ''' Runs on each start of editing; a failing check disables the command and shows the error.
    ''' </summary>
    Private Sub OpenRegistry() Handles m_pEditorEvents.OnStartEditing

        Try
            m_EditorEnabled = GeoHelper.CheckLicense(GC.nortenix_Lic)
        Catch ex As Exception
            m_EditorEnabled = False
            Dim iMsgRes As MsgBoxResult = MsgBox(nortenix_ErrorMSg & Err.Number & Err.Description & Err.Source & GC.nortenix_ErrorDetail, MsgBoxStyle.OkOnly)
        End Try

    End Sub

    ''' <summary>
    ''' Runs again when editing stops, so the flag is rechecked; unlike OpenRegistry, a failure here
    ''' leaves the earlier flag as it was.
    ''' </summary>
    Private Sub ETReadLicence() Handles m_pEditorEvents.OnStopEditing

        Try
            m_EditorEnabled = GeoHelper.CheckLicense(GC.nortenix_Lic)
        Catch ex As Exception
            MsgBox(nortenix_ErrorMSg & Err.Number & Err.Description & Err.Source & GC.nortenix_ErrorDetail, MsgBoxStyle.OkOnly)
        End Try

    End Sub

    ''' <summary>
    ''' Ordered so nothing is written before the input is valid: selection, dialog, parsing,
    ''' settings save, then the edit operation. Any exception goes to one handler that aborts the
    ''' operation only if it had started.
    ''' </summary>
    Public Overrides Sub OnClick()

        Dim iSelCount As Integer
        Dim bRunOK As Boolean
        Dim bOpStarted As Boolean = False

        ' ArcObjects
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = Nothing
        Dim pFeatCur As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pEditLayers As IEditLayers = Nothing
        Dim pFeatLayer As IFeatureLayer
        Dim pFeatClass As IFeatureClass
        Dim pGeoDataset As IGeoDataset
        Dim pMap As IMap = Nothing
        Dim pInvalidArea As IInvalidArea
        Dim pEnvelope As IEnvelope
        Dim pMouseCursor As IMouseCursor
        Dim _pSpatialReference As ISpatialReference
        Dim _pSpatialReference2 As ISpatialReference

        Try
            'GeoFunComObj初始化控制
            If MapSession.GenFunRunner Is Nothing Then MapSession.GenFunRunner = New TGTEGenFunRun

            Dim pApp As IApplication = CType(MapSession.MxApplication, IApplication)
            pMxDoc = CType(pApp.Document, IMxDocument)
            pMap = pMxDoc.FocusMap
            _pSpatialReference = pMap.SpatialReference
            pEnvelope = pMxDoc.ActiveView.Extent


            ' Smoothing applies to the editor's current layer, and the selection is read in that
            ' layer's spatial reference, which is also passed to the runner.
            pEditLayers = CType(pEditor, IEditLayers)
            pFeatLayer = pEditLayers.CurrentLayer
            pFeatClass = pFeatLayer.FeatureClass
            pGeoDataset = CType(pFeatClass, ESRI.ArcGIS.Geodatabase.IGeoDataset)
            _pSpatialReference2 = pGeoDataset.SpatialReference
            'Get the Geometries from current selection
            pFeatCur = GeoHelper.GetSelectedFeatures(iSelCount, _pSpatialReference2, pFeatLayer)
            ' With no cursor the command stops before any prompt is shown.
            If pFeatCur Is Nothing Then
                Dim iMsgRes1 As MsgBoxResult = MsgBox(GC.nortenix_NoFeaturesSelected)
                Return
            End If
            Dim Smoothness As Short = SettingsAccessor.Settings.BSmoothness
            Dim Freedom As Short = SettingsAccessor.Settings.BFreedom


            '用户交互界面获得控制参数
            Dim inputFeatureAttributeNameArray As New ComboPromptForm
            ' The bounds 2 to 20 and 3 to 10 given to the dialog are the same ones enforced below.
            Dim s As String = inputFeatureAttributeNameArray.getModalResult(GC.nortenix_BSmooth_Msg, Smoothness, Freedom, GC.RenveTia_Smoothness, GC.RenveTia_Smoothness_A, 2, 20, 3, 10, pEnvelope)
            ' The dialog returns both values in one string separated by nortenix_ListSpliter,
            ' smoothness first. A non-numeric part ends the command before any setting is saved or
            ' any edit starts.
            If (IsNumeric(Split(s, nortenix_ListSpliter)(0))) Then
                Smoothness = Split(s, nortenix_ListSpliter)(0)
            Else
                Dim iMsgRes As MsgBoxResult = MsgBox(GC.nortenix_NoEnteredParameters, MsgBoxStyle.OkOnly)
                Exit Sub
            End If
            ' Out-of-range input falls back to 5 instead of being rejected: entering 25 gives 5,
            ' entering 20 stays 20. A value too large for Short, such as 70000, fails on
            ' conversion and reaches the Catch instead.
            If Smoothness < 2 Or Smoothness > 20 Then Smoothness = 5
            ' If the returned string holds no separator, index 1 does not exist and the error goes
            ' to the Catch, with no operation started.
            If (IsNumeric(Split(s, nortenix_ListSpliter)(1))) Then
                Freedom = Split(s, nortenix_ListSpliter)(1)
            Else
                Dim iMsgRes As MsgBoxResult = MsgBox(GC.nortenix_NoEnteredParameters, MsgBoxStyle.OkOnly)
                Exit Sub
            End If
            If Freedom < 3 Or Freedom > 10 Then Freedom = 5
            ' Saved before the edit runs, so the values are kept for the next prompt even if
            ' smoothing fails.
            SettingsAccessor.Settings.BSmoothness = Smoothness
            SettingsAccessor.Settings.BFreedom = Freedom
            SettingsAccessor.Settings.Save()
            pInvalidArea = New InvalidArea
            pInvalidArea.Display = pEditor.Display

            pMouseCursor = New MouseCursor
            pMouseCursor.SetCursor(2)

            ' bOpStarted is set right after StartOperation so the handler knows whether
            ' AbortOperation is needed.
            pEditor.StartOperation()
            bOpStarted = True
            bRunOK = MapSession.GenFunRunner.ET_SmoothRun(pFeatClass, pFeatCur, GC.nortenix_Es_BSmooth, Smoothness, Freedom, iSelCount, pInvalidArea, _pSpatialReference2, CType(MapSession.MxApplication, AppRef))

            ' The whole dataset extent is invalidated, not just the changed features, and every
            ' screen cache is redrawn.
            pInvalidArea.Add(pGeoDataset.Extent)
            pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)
            pEditor.StopOperation(GC.nortenix_Es_BSmooth)
            bOpStarted = False

            TableRefresher.ET_RefreshTable(pFeatLayer)

        Catch ex As Exception
            If bOpStarted Then
                bOpStarted = False
                pEditor.AbortOperation()
            End If
            Dim iMsgRes As MsgBoxResult = MsgBox(nortenix_ErrorMSg & Err.Number & Err.Description & Err.Source & GC.nortenix_ErrorParameter_5n, MsgBoxStyle.OkOnly)
        Finally  '释放几何体，防止几何体占有“写锁”
            ' Only the document, map and cursor go through ETReleaseObject; the other references
            ' are just set to Nothing.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            MapHelpers.ETReleaseObject(pFeatCur)
            pFeatLayer = Nothing
            pInvalidArea = Nothing
            pMouseCursor = Nothing
            pFeatClass = Nothing
            pGeoDataset = Nothing
            pEnvelope = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' The command's texts: each holds its own name, except the separator of the two values the
    ''' combo prompt returns (string 14865, as ComboPromptForm joins them). A class nested here is
    ''' found before System.GC.
    ''' </summary>
    Private Shared ReadOnly nortenix_ListSpliter As String = ResourceStrings.GetString(14865)
    Private Const nortenix_ErrorMSg As String = "nortenix_ErrorMSg"

    Private NotInheritable Class GC
        Public Const nortenix_category As String = "nortenix_category"
        Public Const nortenix_Es_BSmooth As String = "nortenix_Es_BSmooth"
        Public Const nortenix_Es_BSmooth_Msg As String = "nortenix_Es_BSmooth_Msg"
        Public Const _nortenix_Es_BSmooth As String = "_nortenix_Es_BSmooth"
        Public Const nortenix_Lic As String = "nortenix_Lic"
        Public Const nortenix_ErrorDetail As String = "nortenix_ErrorDetail"
        Public Const nortenix_NoFeaturesSelected As String = "nortenix_NoFeaturesSelected"
        Public Const nortenix_BSmooth_Msg As String = "nortenix_BSmooth_Msg"
        Public Const RenveTia_Smoothness As String = "RenveTia_Smoothness"
        Public Const RenveTia_Smoothness_A As String = "RenveTia_Smoothness_A"
        Public Const nortenix_NoEnteredParameters As String = "nortenix_NoEnteredParameters"
        Public Const nortenix_ErrorParameter_5n As String = "nortenix_ErrorParameter_5n"
    End Class
End Class
End Namespace
