' An ArcMap menu that lists sixteen commands in five groups, each command identified by a resource
' string. The constructor fixes both the order and the grouping: BeginGroup starts a new group,
' shown as a separator, before the next item. Registration adds the menu to the ArcMap command bar
' category, so it can be placed on menus and toolbars. The caption and name are looked up from
' resource strings whenever ArcMap reads them.
Imports System
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports Support
Namespace EvdaTo
<ComClass(WelroFen.ClassId, WelroFen.InterfaceId, WelroFen.EventsId), ProgId("RenveTia10.WelroFen")> _
Public NotInheritable Class WelroFen
    Inherits BaseMenu

#Region "COM GUIDs"
    Public Const ClassId As String = "4423d351-f771-40c8-a64e-94c1660827fa"
    Public Const InterfaceId As String = "a2b0d9ae-c9db-4124-8a59-e0c171a31d7b"
    Public Const EventsId As String = "0bda5f5f-072f-4bb3-9cb9-75edb83a10ae"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM.
    ''' </summary>
    <ComVisible(False), ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComVisible(False), ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The key is built from this type's GUID in the same way as during unregistration.
        Dim sKeyName As String = System.String.Format(ResourceStrings.atr(1), registerType.GUID)
        MxCommandBars.Register(sKeyName)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKeyName As String = System.String.Format(ResourceStrings.atr(1), registerType.GUID)
        MxCommandBars.Unregister(sKeyName)
    End Sub
#End Region

#Region "Custom Class Constructor"
    ''' <summary>
    ''' The groups hold one, two, two, ten and one items. Moving a BeginGroup call moves where the
    ''' separator appears.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        AddItem(ResourceStrings.atr(28449))
        BeginGroup()
        AddItem(ResourceStrings.atr(28506))
        AddItem(ResourceStrings.atr(28579))
        BeginGroup()
        AddItem(ResourceStrings.atr(28650))
        AddItem(ResourceStrings.atr(28707))
        BeginGroup()
        AddItem(ResourceStrings.atr(28778))
        AddItem(ResourceStrings.atr(28849))
        AddItem(ResourceStrings.atr(28908))
        AddItem(ResourceStrings.atr(28987))
        AddItem(ResourceStrings.atr(29040))
        AddItem(ResourceStrings.atr(29123))
        AddItem(ResourceStrings.atr(29188))
        AddItem(ResourceStrings.atr(29247))
        AddItem(ResourceStrings.atr(29316))
        AddItem(ResourceStrings.atr(29387))
        BeginGroup()
        AddItem(ResourceStrings.atr(29458))
    End Sub
#End Region
    ''' <summary>
    ''' This is the text shown for the menu where it is placed.
    ''' </summary>
    Public Overrides ReadOnly Property Caption() As String
        Get
            Caption = ResourceStrings.atr(28405)
        End Get
    End Property
    ''' <summary>
    ''' The name identifies the menu within ArcMap's command bars.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Name = ResourceStrings.atr(28428)
        End Get
    End Property
End Class
End Namespace
