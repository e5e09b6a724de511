' An ArcMap command that also works as a tool control. When it is created with an ArcMap
' application hook, it passes the application and its document to the shared
' MapSession.CommandForm. The framework then places that form's RunPanel window on a toolbar
' through hWnd. Clicking the command only shows a message. Registration and unregistration both
' format the same resource template with the class GUID, so an unregister removes the entry that
' the register created.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports Support

Namespace EvdaTo
<ComClass("1d4931a1-0c17-4474-8e55-36ec4ef3dc3d", "5c93c66b-e4c4-4acd-85de-de38a7393d96", "444bedc9-5f02-4203-8de9-f8853d1f4a68"), ProgId("RenveTia10.ETOpenSettingsDialog")> _
Public NotInheritable Class ETOpenSettingsDialog
    Inherits BaseCommand
    Implements IToolControl

    ''' <summary>
    ''' These three constants repeat the GUIDs in the ComClass attribute, so a change to one must
    ''' also be made to the other.
    ''' </summary>
    Public Const ClassId As String = "1d4931a1-0c17-4474-8e55-36ec4ef3dc3d"
    Public Const InterfaceId As String = "5c93c66b-e4c4-4acd-85de-de38a7393d96"
    Public Const EventsId As String = "444bedc9-5f02-4203-8de9-f8853d1f4a68"

    Private m_pMxDocument As IMxDocument
    Private m_pMap As IMap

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
        ' The category entry name is resource string 1 with the type's GUID substituted into it.
        ' ArcGISCategoryUnregistration builds it the same way.
        Dim sName As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(sName)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sName As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(sName)
    End Sub
#End Region
    Sub New()
        MyBase.m_category = ResourceStrings.GetString(71)
        MyBase.m_caption = ResourceStrings.GetString(14386)
        MyBase.m_message = ResourceStrings.GetString(14433)
        MyBase.m_toolTip = ResourceStrings.GetString(14433)
        MyBase.m_name = ResourceStrings.GetString(14571)
        MyBase.m_helpID = 1000
        MyBase.m_helpFile = MapSession.HelpFilePath
        Dim thisDocument As IMxDocument

    End Sub

    Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                ' Testing for Version status;
                MapHelpers.transfer95to100()

                ' Only an ArcMap hook enables the command. Any other host leaves it disabled, and
                ' a Nothing hook changes nothing.
                If TypeOf hook Is IMxApplication Then

                    MapSession.MxApplication = DirectCast(hook, IMxApplication)
                    ' TryCast leaves m_pMxDocument as Nothing when the document is not an
                    ' IMxDocument, and that Nothing is still passed on to CommandForm.Doc.
                    m_pMxDocument = TryCast(DirectCast(hook, IApplication).Document, IMxDocument)
                    ' CommandForm is given the document and application here, before the framework
                    ' asks for hWnd.
                    MapSession.CommandForm.Doc = m_pMxDocument
                    MapSession.CommandForm.Application = DirectCast(hook, IApplication)

                    ' Disable if it is not ArcMap 
                    MyBase.m_enabled = True
                Else
                    MyBase.m_enabled = False
                End If
            End If

        Catch ex As Exception
            ' Inside this Catch, Err.Description holds the caught exception's message. It is shown
            ' in a dialog titled with a resource string.
            MsgBox(Err.Description, , ResourceStrings.GetString(14525))
        End Try
    End Sub

    ''' <summary>
    ''' The handle that is returned is RunPanel's; the value assigned to hWnd on the line before
    ''' is replaced by the Return. MapSession.CommandForm must exist before the framework asks for
    ''' this.
    ''' </summary>
    Public Shadows ReadOnly Property hWnd() As Integer Implements IToolControl.hWnd
        Get
            hWnd = MapSession.CommandForm.Handle.ToInt32
            Return MapSession.CommandForm.RunPanel.Handle.ToInt32

        End Get
    End Property

    ''' <summary>
    ''' Because this returns True only for toolbars, the framework can embed the control's window in
    ''' a toolbar and cannot place it on a menu.
    ''' </summary>
    Public Function OnDrop(ByVal barType As ESRI.ArcGIS.SystemUI.esriCmdBarType) As Boolean Implements ESRI.ArcGIS.SystemUI.IToolControl.OnDrop

        'Return true if the control is added to a toolbar; false if it is added to a menu.
        If barType = ESRI.ArcGIS.SystemUI.esriCmdBarType.esriCmdBarTypeToolbar Then
            Return True
        End If
        Return False

    End Function

    Public Sub OnFocus(ByVal complete As ESRI.ArcGIS.SystemUI.ICompletionNotify) Implements ESRI.ArcGIS.SystemUI.IToolControl.OnFocus

        'Do nothing

    End Sub

    ''' <summary>
    ''' This property returns True whatever OnCreate stored in m_enabled.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The click shows one resource message, and the returned result is not used.
    ''' </summary>
    Overrides Sub OnClick()
        Dim msg1 As MsgBoxResult = MsgBox(ResourceStrings.GetString(14566))
    End Sub

End Class
End Namespace
