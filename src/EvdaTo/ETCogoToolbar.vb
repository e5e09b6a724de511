' An ArcMap toolbar that holds three commands, each named by a resource string and added in order
' by the constructor. The registration functions place it in the ArcMap command bar category, so
' it appears in ArcMap's toolbar lists. Its caption and name are read from resource strings each
' time ArcMap asks for them.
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
<ComClass(ETCogoToolbar.ClassId, ETCogoToolbar.InterfaceId, ETCogoToolbar.EventsId), _
ProgId("RenveTia10.ETCogoToolbar")> _
Public NotInheritable Class ETCogoToolbar
    Inherits BaseToolbar

#Region "COM GUIDs"
    Public Const ClassId As String = "df424117-5722-4ad4-85ff-935eeaf8082a"
    Public Const InterfaceId As String = "7bae56ee-a9f4-4b1c-a2cb-4f07cb0e3f0d"
    Public Const EventsId As String = "9a891ef2-7cd6-4cd0-8eaa-dd480eeb2cc4"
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
        Dim sKeyName As String = System.String.Format(ResourceStrings.atr(1), registerType.GUID)
        ' Registered under MxCommandBars, not MxCommands, because a toolbar is a command bar
        ' rather than a single command.
        MxCommandBars.Register(sKeyName)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKeyName As String = System.String.Format(ResourceStrings.atr(1), registerType.GUID)
        MxCommandBars.Unregister(sKeyName)
    End Sub
#End Region

#Region "Custom Class Constructor"
    ''' <summary>
    ''' Each AddItem string identifies a command to place on the bar, and the order of the calls
    ''' sets the order of the buttons.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        AddItem(ResourceStrings.atr(28246))
        AddItem(ResourceStrings.atr(28295))
        AddItem(ResourceStrings.atr(28348))
    End Sub
#End Region
    ''' <summary>
    ''' This is the title shown on the toolbar.
    ''' </summary>
    Public Overrides ReadOnly Property Caption() As String
        Get
            Caption = ResourceStrings.atr(28227)
        End Get
    End Property
    ''' <summary>
    ''' The name identifies the bar within ArcMap, so it must not clash with other command bars.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Name = ResourceStrings.atr(4867)
        End Get
    End Property
End Class
End Namespace
