Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports System.Runtime.InteropServices
Imports Support

Namespace EvdaTo
''' <summary>
'''  The MxCommandBars category specifies that a COM class is a Menu or Toolbar. 
''' A class can implement one or both of the IMenu and IToolbar interfaces and 
''' can be composed of objects that allow users to interact with ArcMap through 
''' menus and toolbars. 
''' </summary>
<ComClass(GDSMenu.ClassId, GDSMenu.InterfaceId, GDSMenu.EventsId), _
ProgId("RenveTia10.GDSMenu")> _
Public NotInheritable Class GDSMenu
    Inherits BaseMenu

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "2888ede8-b687-403f-b8ca-763c0e175ffb"
    Public Const InterfaceId As String = "ba5a869e-bdd9-413c-8754-78266041823d"
    Public Const EventsId As String = "35e6a8df-2174-40cc-98a0-02772a938773"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)

        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Registering under MxCommandBars makes ArcMap list this class as a menu or toolbar, not as a
    ''' command. The tool class uses MxCommands for that reason.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommandBars.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommandBars.Unregister(regKey)
    End Sub

#End Region
#End Region

#Region "overridden class methods"
    Public Sub New()
        MyBase.New()

        ' The MxCommandBars category identifies classes that can be used 
        ' as ArcMap menus or toolbars.

        AddItem(ResourceStrings.GetString(16115))
        ' Each string names one command to show. Items appear in the order they are added here, so
        ' changing the order of these calls reorders the menu.
        AddItem(ResourceStrings.GetString(16162))
        AddItem(ResourceStrings.GetString(16203))
        AddItem(ResourceStrings.GetString(16254))
        AddItem(ResourceStrings.GetString(16303))
        AddItem(ResourceStrings.GetString(16344))
    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            ' The caption is empty, so the menu shows no title text of its own.
            Caption = ""
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            ' The name comes from resources rather than being fixed in code. Changing that
            ' resource changes the identity ArcMap uses for this menu.
            Name = ResourceStrings.GetString(16100)
        End Get
    End Property

#End Region

End Class
End Namespace
