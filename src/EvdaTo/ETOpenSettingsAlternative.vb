' An ArcMap command that opens the settings form as a modal dialog, starting on the tab index
' stored in CurTab. It is enabled only when created with an IMxApplication hook, and it uses the
' same GUID-keyed MxCommands registration pattern as the tools.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices
Imports Support

Namespace EvdaTo
<ComClass(ETOpenSettingsAlternative.ClassId, ETOpenSettingsAlternative.InterfaceId, ETOpenSettingsAlternative.EventsId), _
 ProgId("EvdaTo.ETOpenSettingsAlternative")> _
Public NotInheritable Class ETOpenSettingsAlternative
    Inherits BaseCommand

    ''' <summary>
    ''' These GUIDs are passed to ComClass as the COM class, interface and events identities, and
    ''' registration keys on the type's GUID.
    ''' </summary>
    Public Const ClassId As String = "1654db8e-aed2-4342-8881-786bd4825944"
    Public Const InterfaceId As String = "9b15beec-7100-44b2-a8ec-fcf8217f7387"
    Public Const EventsId As String = "4a03a6ea-8f51-4887-a44b-706ff41c3cf4"

    '
    ' Registry Registration
    '
    Public Sub New()
        MyBase.New()
        MyBase.m_category = ResourceStrings.GetString(71)
        MyBase.m_caption = ResourceStrings.GetString(14386)
        MyBase.m_message = ResourceStrings.GetString(14433)
        MyBase.m_toolTip = ResourceStrings.GetString(14433)
        MyBase.m_name = ResourceStrings.GetString(14474)
        MyBase.m_helpID = 1000
        MyBase.m_helpFile = MapSession.HelpFilePath
        Me.m_bitmap = ImageResources.nortenix_settings
    End Sub

    <ComVisible(False), ComRegisterFunction()> _
    Public Overloads Shared Sub RegisterFunction(ByVal registerType As Type)
        reg(registerType)
    End Sub

    <ComVisible(False), ComUnregisterFunction()> _
    Public Overloads Shared Sub UnregisterFunction(ByVal registerType As Type)
        unreg(registerType)
    End Sub

    ''' <summary>
    ''' Resource string 1 is formatted with the type GUID, and unreg builds the same key, so the two
    ''' calls stay symmetric.
    ''' </summary>
    Private Shared Sub reg(ByVal o As Type)
        Dim s As String = String.Format(ResourceStrings.GetString(1), o.GUID)
        MxCommands.Register(s)
    End Sub

    Private Shared Sub unreg(ByVal o As Type)
        Dim s As String = String.Format(ResourceStrings.GetString(1), o.GUID)
        MxCommands.Unregister(s)
    End Sub

    Private m_pMxDoc As IMxDocument
    Private m_pMap As IMap

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                ' Any other non-null hook disables the command. A hook of Nothing leaves the
                ' enabled state unchanged.
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = hook
                    MyBase.m_enabled = True
                Else
                    MyBase.m_enabled = False
                End If
            End If
        Catch
            MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' Using disposes the form once ShowDialog returns. The dialog result is stored but not
            ' read afterwards, and errors only show their description.
            Using pETfrmSettings As New SettingsForm
            pETfrmSettings.tabCon.SelectedIndex = SettingsAccessor.Settings.CurTab
            Dim settingsret As DialogResult = pETfrmSettings.ShowDialog
            End Using
        Catch
            MsgBox(Err.Description)
        End Try

    End Sub
End Class
End Namespace
