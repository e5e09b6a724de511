' Defines a COM-registered ArcMap toolbar whose caption, name and contents all come from resource
' strings. Registration adds the class to the ArcMap command bars category under a key built from
' its GUID, and the constructor fills the bar with twelve commands arranged in four groups.
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports Support

Namespace EvdaTo
<ProgId("RenveTia10.ETMiscToolbar")> _
<ComClass(ETMiscToolbar.ClassId, ETMiscToolbar.InterfaceId, ETMiscToolbar.EventsId)> _
Public NotInheritable Class ETMiscToolbar
    Inherits BaseToolbar

#Region "COM GUIDs"
    Public Const ClassId As String = "98d45f8b-0a33-4a15-b11f-840f93de865f"
    Public Const InterfaceId As String = "aaee17a4-7a32-40a6-8de4-962ee27e69d0"
    Public Const EventsId As String = "81ab4b5b-fb97-4d2f-8e5b-2fe0e310ee6f"
#End Region

#Region "COM Registration Function(s)"
    <ComVisible(False)> _
    <ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)

        Dim sKeyName As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        ' Registered as a command bar rather than a command, so ArcMap offers it as a toolbar.
        MxCommandBars.Register(sKeyName)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)

        Dim sKeyName As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommandBars.Unregister(sKeyName)

    End Sub

#End Region


    Public Overrides ReadOnly Property Caption() As String
        Get
            Return ResourceStrings.GetString(32266)
        End Get
    End Property
    Public Overrides ReadOnly Property Name() As String
        Get
            Return ResourceStrings.GetString(32303)
        End Get
    End Property

    ''' <summary>
    ''' Items appear in the order they are added, each named by a resource string; every BeginGroup
    ''' makes the next item start a new group with a separator, which gives groups of three, three,
    ''' four and two commands.
    ''' </summary>
    Public Sub New()
        AddItem(ResourceStrings.GetString(32330))

        AddItem(ResourceStrings.GetString(32387))

        AddItem(ResourceStrings.GetString(32448))

        BeginGroup()

        AddItem(ResourceStrings.GetString(32495))

        AddItem(ResourceStrings.GetString(32546))

        AddItem(ResourceStrings.GetString(32597))

        BeginGroup()

        AddItem(ResourceStrings.GetString(32660))

        AddItem(ResourceStrings.GetString(32717))

        AddItem(ResourceStrings.GetString(32768))

        AddItem(ResourceStrings.GetString(32823))

        BeginGroup()

        AddItem(ResourceStrings.GetString(32872))

        AddItem(ResourceStrings.GetString(32939))

    End Sub

End Class
End Namespace
