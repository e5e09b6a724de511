' An ArcMap command that opens a TraverseForm for the current edit layer and keeps its
' availability in step with the editor's edit session. OnCreate stores the application hook in
' MapSession and subscribes to the editor's events. Starting or stopping editing recomputes
' CmdEnabled, which Enabled reports, and closes any form held in MapSession.MapHandler. OnClick
' walks from the application to the edit layer's spatial reference, builds the form only if
' MapSession.MapHandler is empty, then hands it the display and document and shows it. OnCreate
' must run before OnClick, since the editor and application references are set there.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices.ComTypes
Imports Support


Namespace EvdaTo
''' <summary>
''' ComClass binds the three GUID constants below to the exposed COM class, interface and events, so
''' they must stay unique and unchanged once registered.
''' </summary>
<ComClass(ETCogoStart.ClassId, ETCogoStart.InterfaceId, ETCogoStart.EventsId), _
ProgId("RenveTia10.ETCogoStart")> _
Public NotInheritable Class ETCogoStart
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "6bed7b2a-a9f7-4155-9d50-0c60433c5577"
    Public Const InterfaceId As String = "dc0ca284-8f94-4504-9c6c-5f395999ab9d"
    Public Const EventsId As String = "01c8ca6d-7a4e-46d0-9546-3b0d1c0e1458"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called when the assembly is registered for COM, so ArcMap can list the command in its
    ''' command category.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The key is built by formatting this type's GUID into the template at resource index 1.
        ' Unregistration builds it the same way, so both remove and add the same key.
        Dim sKeyName As String = System.String.Format(ResourceStrings.atr(1), registerType.GUID)
        MxCommands.Register(sKeyName)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKeyName As String = System.String.Format(ResourceStrings.atr(1), registerType.GUID)
        MxCommands.Unregister(sKeyName)
    End Sub
#End Region

#Region "Local Variables"

    ''' <summary>
    ''' Set once in OnCreate. OnClick casts it to IEditLayers to find the layer being edited.
    ''' </summary>
    Private m_edEditor As IEditor
    ''' <summary>
    ''' This holds the same editor object cast to the Editor coclass. Assigning it wires up the
    ''' Handles clauses below.
    ''' </summary>
    Private WithEvents m_pEditorEvents As Editor
    ''' <summary>
    ''' Starts False, so the command stays disabled until an edit session event sets it.
    ''' </summary>
    Private CmdEnabled As Boolean
#End Region

#Region "Custom Class Constructor"
    ''' <summary>
    ''' These BaseCommand fields are what ArcMap reads for the caption, tooltip, category, icon and
    ''' help topic 1043 in the session help file.
    ''' </summary>
    Public Sub New()
        m_category = ResourceStrings.atr(71)
        m_caption = ResourceStrings.atr(5914)
        m_message = ResourceStrings.atr(5941)
        m_toolTip = ResourceStrings.atr(5941)
        m_name = ResourceStrings.atr(5992)
        m_checked = False
        m_helpID = 1043
        m_helpFile = MapSession.HelpFilePath
        m_bitmap = ImageResources.cogoStart_2

    End Sub
#End Region

    ''' <summary>
    ''' A hook that is not an ArcMap application disables the command. A Nothing hook leaves
    ''' m_enabled as it was.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try

            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = CType(hook, IMxApplication)
                    m_edEditor = EditorAccess.ats
                    ' The events are declared on the Editor coclass, not on IEditor, so this cast
                    ' is needed before the handlers can fire.
                    m_pEditorEvents = CType(m_edEditor, Editor)

                    m_enabled = CmdEnabled
                Else
                    m_enabled = False
                End If


            End If
        Catch ex As Exception
            ' Err mirrors the caught exception, so Err.Description is the exception's message.
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.atr(71))
        End Try
    End Sub

    ''' <summary>
    ''' Returns CmdEnabled rather than m_enabled, so only the editor events decide whether the
    ''' command can be clicked.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return CmdEnabled
        End Get
    End Property

    ''' <summary>
    ''' Closing and clearing the shared form here makes the next click build a new one for the new
    ''' session's edit layer.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Dim sRecord() As String
        Try
            CmdEnabled = GeoHelper.da(ResourceStrings.atr(4537))
            If Not MapSession.MapHandler Is Nothing Then
                MapSession.MapHandler.Close()
                MapSession.MapHandler = Nothing
            End If
        Catch
            CmdEnabled = False
            ' The message alternates label strings with the error number, description and source.
            ' The error number becomes text as the array is filled.
            sRecord = New String() {ResourceStrings.atr(339), Err.Number, ResourceStrings.atr(352), Err.Description, ResourceStrings.atr(357), Err.Source, ResourceStrings.atr(4546)}
            Dim msg As MsgBoxResult = MsgBox(String.Concat(sRecord), MsgBoxStyle.OkOnly)
        End Try
    End Sub
    ''' <summary>
    ''' Same as m_pEditorEvents_OnStartEditing, except that a failure leaves CmdEnabled unchanged and ends the message
    ''' with a different resource string.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        Dim sRecord() As String
        Try
            CmdEnabled = GeoHelper.da(ResourceStrings.atr(4537))
            If Not MapSession.MapHandler Is Nothing Then
                MapSession.MapHandler.Close()
                MapSession.MapHandler = Nothing
            End If
        Catch
            sRecord = New String() {ResourceStrings.atr(339), Err.Number, ResourceStrings.atr(352), Err.Description, ResourceStrings.atr(357), Err.Source, ResourceStrings.atr(4629)}
            MsgBox(String.Concat(sRecord), MsgBoxStyle.OkOnly)
        End Try
    End Sub
    ''' <summary>
    ''' Does only the form-closing half of the editor handlers and leaves CmdEnabled untouched.
    ''' </summary>
    Private Sub CheckSentryAble()
        Dim sRecord() As String
        Try


            If Not MapSession.MapHandler Is Nothing Then
                MapSession.MapHandler.Close()
                MapSession.MapHandler = Nothing
            End If
        Catch
            sRecord = New String() {ResourceStrings.atr(339), Err.Number, ResourceStrings.atr(352), Err.Description, ResourceStrings.atr(357), Err.Source, ResourceStrings.atr(4629)}
            Dim msg As MsgBoxResult = MsgBox(String.Concat(sRecord), MsgBoxStyle.OkOnly)
        End Try
    End Sub
    ''' <summary>
    ''' If there is no current edit layer, reading FeatureClass from Nothing throws. The Catch then
    ''' reports it and no form is shown.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pMxDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pEditLayers As IEditLayers = Nothing
        Dim pCurEditLayer As IFeatureLayer
        Dim pCurFeatClass As IFeatureClass
        Dim pSelFeatCur As IFeatureCursor = Nothing
        Dim pGeoDs As IGeoDataset
        Dim pSpatialRef As ISpatialReference
        Dim MyInvalid As IInvalidArea
        Dim pMouseCursor As IMouseCursor
        Dim in_app As IApplication
        Try
            ' The runner is created once and kept in MapSession for later clicks.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If
            in_app = MapSession.MxApplication
            pMxDoc = CType(in_app.Document, IMxDocument)
            pMap = pMxDoc.FocusMap
            pEditLayers = CType(m_edEditor, IEditLayers)
            pCurEditLayer = pEditLayers.CurrentLayer
            pCurFeatClass = pCurEditLayer.FeatureClass
            pGeoDs = CType(pCurFeatClass, IGeoDataset)
            pSpatialRef = pGeoDs.SpatialReference
            ' An existing form is reused. The editor handlers clear it, so a fresh one appears
            ' only after an edit session starts or stops.
            If MapSession.MapHandler Is Nothing Then
                MapSession.MapHandler = New TraverseForm
            End If
            ' The display and document are assigned before Show, so the form has them as soon as
            ' it appears.
            With MapSession.MapHandler
                .AppDisplay = MapSession.MxApplication.Display
                .MxDocument = pMxDoc
                .Show()
            End With
        Catch
            Dim sRecord() As String
            sRecord = New String() {ResourceStrings.atr(339), Err.Number, ResourceStrings.atr(352), Err.Description, ResourceStrings.atr(357), Err.Source, ResourceStrings.atr(5339)}
            Dim msg As MsgBoxResult = MsgBox(String.Concat(sRecord), MsgBoxStyle.OkOnly)
        Finally
            ' The Finally block runs on both success and failure, so these COM references are
            ' dropped either way.
            pMxDoc = Nothing
            MapHelpers.ETReleaseObject(pMap)
            pEditLayers = Nothing
            MapHelpers.ETReleaseObject(pSelFeatCur)
            pCurEditLayer = Nothing
            MyInvalid = Nothing
            pMouseCursor = Nothing
            pGeoDs = Nothing
            pCurFeatClass = Nothing
            pSpatialRef = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Any assignment, True or False, simply runs CheckSentryAble.
    ''' </summary>
    Private WriteOnly Property SentryAble() As Boolean
        <DebuggerStepThrough()> _
        Set(ByVal value As Boolean)
            CheckSentryAble()
        End Set
    End Property

End Class
End Namespace
