' Provides an ArcMap command that runs ET_AddCogoFields on a feature layer the user names.
' OnCreate stores the ArcMap application in the shared MapSession and hooks editor events, while
' the Enabled property switches the command off during any edit session. OnClick creates the
' shared GenFun runner if needed and shows a modal prompt seeded with the current view extent. It
' looks the answer up as a layer name and passes that layer, with the linear and angular
' precisions from settings, to the runner. Every outcome, including exceptions, is reported in a
' message box, and the document and map references are released on every exit path.
Imports System.Runtime.InteropServices

Imports GenFunRuntime
Imports Support

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Display

Namespace EvdaTo
''' <summary>
''' ComClass exposes the class to COM with the three GUID constants declared below, and ProgId fixes
''' the name under which it is created.
''' </summary>
<ComClass(ETAddCogoFields.ClassId, ETAddCogoFields.InterfaceId, ETAddCogoFields.EventsId), ProgId("RenveTia10.ETAddCogoFields")> _
Public NotInheritable Class ETAddCogoFields
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    ' A creatable COM class must have a Public Sub New() 
    ' without parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.
    '
    Shared m_Instances As New List(Of WeakReference)

    ''' <summary>
    ''' Each new instance is recorded as a weak reference in the shared list, so the list does not
    ''' keep commands alive; the lock guards the list against constructors running at the same time.
    ''' </summary>
    Public Sub New()
        SyncLock m_Instances
            m_Instances.Add(New WeakReference(Me))
        End SyncLock

        m_category = ResourceStrings.GetString(71)
        m_caption = ResourceStrings.GetString(4370)
        m_message = ResourceStrings.GetString(4401)
        m_toolTip = ResourceStrings.GetString(4401)
        m_name = ResourceStrings.GetString(4506)
        ' The help topic number is paired with the help file path held in MapSession.
        m_helpID = 1045

        m_helpFile = MapSession.HelpFilePath
        m_checked = False
        m_bitmap = ImageResources.cogofields_1
    End Sub

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub


    <ComVisible(False), ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#End Region

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The category key is built by formatting resource string 1 with this type's GUID, and
        ' unregistration builds the identical key so the two calls stay symmetric.
        Dim sKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(sKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(sKey)
    End Sub

#End Region

    Public Const ClassId = "5b5789b6-c537-4420-a004-12fee8c59411"
    Public Const InterfaceId = "d553c3a1-bab1-482b-ae30-05cc8faac672"
    Public Const EventsId = "c29d8235-c47d-4240-badd-de97e426dd4f"

    Private m_pEditor As IEditor
    Private WithEvents m_pEditorEvents As Editor
    Private m_pEditorHasStarted As Boolean

    ''' <summary>
    ''' A Nothing hook leaves every field unchanged; a hook that is not ArcMap disables the command.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = hook
                    m_pEditor = EditorAccess.GetEditor()
                    ' Assigning the editor to the WithEvents field is what binds the Handles
                    ' methods below to it.
                    m_pEditorEvents = m_pEditor

                    ' m_enabled is seeded here, but the Enabled override below computes its own
                    ' answer and does not read m_enabled.
                    m_enabled = m_pEditorHasStarted

                Else
                    m_enabled = False
                End If
            End If
        Catch ex As Exception
            MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try
    End Sub

    ''' <summary>
    ''' The editor is queried on every call: the result is False while an edit session is active and
    ''' True otherwise, so the command can run only outside editing.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Dim pEd As IEditor = EditorAccess.GetEditor()
            If pEd.EditState = esriEditState.esriStateEditing Then
                Enabled = False
            Else
                Enabled = True
            End If
        End Get

    End Property

    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
    End Sub

    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
    End Sub

    Public Overrides Sub OnClick()
        Dim pApp As IApplication
        Dim pMxDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pEditLayers As IEditLayers = Nothing
        Dim pGenerals As GenFunRuntime._TGTEGenFunRun

        Dim File_FC As String

        Dim pFeatureLayer As IFeatureLayer
        Dim pSRef As ISpatialReference
        Dim strTemp As String

        Dim LinPrec As Integer
        Dim AngPrec As Integer
        Dim msgTitle As String
        Dim pEnv As IEnvelope
        Dim result As Boolean

        Try


            ' The runner is created once and kept in MapSession, so later clicks reuse it instead
            ' of constructing a new one.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New TGTEGenFunRunClass
            End If
            pGenerals = MapSession.GenFunRunner
            pApp = MapSession.MxApplication
            pMxDoc = pApp.Document
            pMap = pMxDoc.FocusMap
            pSRef = pMap.SpatialReference
            pEnv = pMxDoc.ActiveView.Extent


            Dim pLocals As New PromptDialog()


            msgTitle = ResourceStrings.GetString(4028)
            strTemp = String.Empty
            ' The prompt's result is treated as a layer name; an empty answer ends the command
            ' without changes.
            File_FC = pLocals.getModalResult(msgTitle, ResourceStrings.GetString(4059), strTemp, pEnv, ResourceStrings.GetString(4084), False, True)
            ' The dialog is disposed as soon as its result has been read.
            pLocals.Dispose()

            ' Len returns 0 for Nothing as well as for an empty string, so both cases end here.
            If Len(File_FC) = 0 Then
                Exit Sub
            End If

            ' Get the new feature layer
            pFeatureLayer = GeoHelper.ETGetLayerByName(File_FC)
            If pFeatureLayer Is Nothing Then
                Dim msg As MsgBoxResult = MsgBox(ResourceStrings.GetString(4093))
                Exit Sub
            End If

            ' Both precisions come from saved settings, not from the prompt.
            LinPrec = SettingsAccessor.Settings.cogoLinPrec
            AngPrec = SettingsAccessor.Settings.cogoAngPrec

            result = pGenerals.ET_AddCogoFields(pFeatureLayer, LinPrec, AngPrec)
            ' A False result shows the failure text and stops; True appends the layer's name to
            ' the success text.
            If Not (result) Then
                MsgBox(ResourceStrings.GetString(4237))
                Exit Sub
            Else
                Dim msg As MsgBoxResult = MsgBox(ResourceStrings.GetString(4286) & pFeatureLayer.Name)
            End If

        Catch ex As Exception
            ' The seven slots, 0 to 6, alternate resource labels with the error number,
            ' description and source, then end with a closing text, all joined in order by
            ' String.Concat.
            Dim mensaje(6) As String

            mensaje(0) = ResourceStrings.GetString(339)
            mensaje(1) = Err.Number
            mensaje(2) = ResourceStrings.GetString(352)
            mensaje(3) = Err.Description
            mensaje(4) = ResourceStrings.GetString(357)
            mensaje(5) = Err.Source
            mensaje(6) = ResourceStrings.GetString(4329)
            Dim msg As MsgBoxResult = MsgBox(String.Concat(mensaje))
        Finally
            ' Finally also runs after each early Exit Sub, which is why pMxDoc and pMap start as
            ' Nothing before the Try.
            MapHelpers.ETReleaseObject(pMxDoc)
            MapHelpers.ETReleaseObject(pMap)
            pEnv = Nothing
        End Try
    End Sub


End Class
End Namespace
