' Defines an ArcMap toolbar registered in the MxCommandBars category whose four items, caption and
' name all come from ResourceStrings, so the toolbar's contents are set by those resource entries
' rather than by code.
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports Support

Namespace EvdaTo
<ComClass(ETAttributesToolbar.ClassId, ETAttributesToolbar.InterfaceId, ETAttributesToolbar.EventsId), ProgId("RenveTia10.ETAttributesToolbar")> _
Public NotInheritable Class ETAttributesToolbar
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseToolbar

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
    ''' <summary>
    ''' Unlike the commands, this class registers under MxCommandBars, with the same GUID-formatted
    ''' key used for both registration and removal.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommandBars.Register(sKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommandBars.Unregister(sKey)
    End Sub

#End Region

    Public Const ClassId = "53389274-f4c7-4594-8500-38c734589f89"
    Public Const InterfaceId = "aa0477d6-c735-48ca-943d-7445773e1a08"
    Public Const EventsId = "3cad8131-b1a8-4078-9a9c-fc00a557bd53"

    ''' <summary>
    ''' The items are added in this order, so the toolbar lists them in the same sequence; each
    ''' string identifies one item and is looked up from resources.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Me.AddItem(ResourceStrings.GetString(28005))
        Me.AddItem(ResourceStrings.GetString(28064))
        Me.AddItem(ResourceStrings.GetString(28115))
        Me.AddItem(ResourceStrings.GetString(28172))
    End Sub


    ''' <summary>
    ''' Caption and Name are read from resources on every access rather than stored in fields.
    ''' </summary>
    Public Overrides ReadOnly Property Caption() As String
        Get
            Caption = ResourceStrings.GetString(27935)
        End Get
    End Property


    Public Overrides ReadOnly Property Name() As String
        Get
            Name = ResourceStrings.GetString(27966)
        End Get
    End Property

End Class
End Namespace
