' A menu for ArcMap's command bars that holds three items and registers itself in ArcMap's command
' bar category. Registration and unregistration both build a component-category key from the class
' GUID, and the constructor fills the menu with items looked up from resource strings. Its caption
' is empty and its name comes from a resource string.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem

Namespace EvdaTo
<ComClass(OffMenu.ClassId, OffMenu.InterfaceId, OffMenu.EventsId), _
ProgId("RenveTia10.OffMenu")> _
Public NotInheritable Class OffMenu
    Inherits BaseMenu

#Region "COM GUIDs"
    Public Const ClassId As String = "db3dab7d-81a1-49dc-8a22-c61053e917e8"
    Public Const InterfaceId As String = "8f2e1df8-b89d-4722-97dd-c6f382239181"
    Public Const EventsId As String = "ffd20e5f-0ea0-4096-89a1-bb684c88dc08"
#End Region

#Region "COM Registration Function(s)"

    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' The key is resource string 1 formatted with the type's GUID. Unregistration builds it the
    ''' same way, so the two must stay in step for the entry to be removed.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As System.Type)
        Dim sKey As String = String.Format(Support.ResourceStrings.GetString(1), registerType.GUID)
        MxCommandBars.Register(sKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As System.Type)
        Dim sKey As String = String.Format(Support.ResourceStrings.GetString(1), registerType.GUID)
        MxCommandBars.Unregister(sKey)
    End Sub

#End Region

#Region "Class Constructor"

    Public Sub New()
        MyBase.New()

        ' Items appear in the order they are added, and each is identified by a resource string.
        MyBase.AddItem(Support.ResourceStrings.GetString(16708))
        MyBase.AddItem(Support.ResourceStrings.GetString(16753))
        MyBase.AddItem(Support.ResourceStrings.GetString(16798))

    End Sub

#End Region

#Region "Overridden Class Methods"

    Public Overrides ReadOnly Property Caption() As String
        Get
            ' Every call returns an empty caption.
            Caption = ""
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Name = Support.ResourceStrings.GetString(16693)
        End Get
    End Property

#End Region

End Class
End Namespace
