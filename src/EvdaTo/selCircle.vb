Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports Support

Namespace EvdaTo
''' <summary>
''' Select-by-circle button that replaces items on the ObnoTix_Editor_menu bar and makes the
''' AttributeLink menu the active tool.
''' </summary>
<ComClass(selCircle.ClassId, selCircle.InterfaceId, selCircle.EventsId), _
ProgId("RenveTia10.selCircle") _
> Public NotInheritable Class selCircle : Inherits BaseCommand
#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        Register(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        Unregister(registerType)
    End Sub

    Private Shared Sub Register(ByVal registerType As Type)
        ' For this class the key is "HKEY_CLASSES_ROOT\CLSID\{7f15f3cd-aa85-440e-9066-1ea63012c3e9}".
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(sKey)
    End Sub
    Private Shared Sub Unregister(ByVal registerType As Type)
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(sKey)
    End Sub
#End Region

    Public Const ClassId As String = "7f15f3cd-aa85-440e-9066-1ea63012c3e9"
    Public Const InterfaceId As String = "7ccb4e9f-fefe-49bf-84ee-8ed90a4685b9"
    Public Const EventsId As String = "8eaa2632-2f76-4dcb-86ff-8eda7f1e5b26"

    Public Sub New()
        MyBase.m_category = "ObnoTix"
        MyBase.m_caption = "Select Circle"
        MyBase.m_message = "Select Extent"
        MyBase.m_toolTip = "Select Extent"
        ' commandId5 in OnClick names the select box button, so that item is removed when
        ' this button is clicked.
        MyBase.m_name = "ObnoTix_select_circle"
        MyBase.m_checked = False

        MyBase.m_bitmap = ImageResources.select_by_circle
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)

        If hook Is Nothing Then
            Exit Sub
        End If
        ' OnClick relies on this shared field, which is set only here.
        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            MapSession.MxApplication = CType(hook, IMxApplication)
            MyBase.m_enabled = True
        Else
            MyBase.m_enabled = False

        End If

    End Sub

    Public Overrides Sub OnClick()

        Dim errorHandlerCode As Long
        Dim commandUID As UID = New UID
        Try


            ' Every failure past this line shows "Err.Number: 1".
            errorHandlerCode = 1
            Dim application As IApplication = CType(MapSession.MxApplication, IApplication)
            Dim m_document As IDocument = application.Document
            Dim commandBars As ICommandBars = m_document.CommandBars
            Dim toolbarAsControl As ICommandBar = _
                commandBars.Find("ObnoTix_Editor_menu", False, False)
            'Since we do not have the command bar, we cannot continue

            If toolbarAsControl Is Nothing Then
                Exit Sub
            End If

            'Initialize UIDs for the toolbar commands we need to work with
            Dim commandId1 As New UID
            commandId1.Value = "ObnoTix_EditSelMenu1"

            Dim commandId2 As New UID
            ' commandId2 is removed first and then inserted again, so repeated clicks keep a
            ' single copy of it.
            commandId2.Value = "ObnoTix_AttributeLink_selTogglMexmenu1"

            Dim commandId3 As New UID
            commandId3.Value = "ObnoTix_DistanceMenu1"

            Dim commandId4 As New UID
            commandId4.Value = "esriArcMapUI.MxCustomToolBox"

            Dim commandId5 As New UID
            commandId5.Value = "ObnoTix_select_box"
            Dim commandItem As ICommandItem

            If toolbarAsControl.Find(commandId1, False) Is Nothing Then
                Exit Sub
            End If

            ' Missing items are skipped, so the removals do not fail on a partly customized bar.
            commandItem = toolbarAsControl.Find(commandId2, False)
            If Not commandItem Is Nothing Then
                commandItem.Delete()
            End If


            commandItem = toolbarAsControl.Find(commandId3, False)
            If Not commandItem Is Nothing Then
                commandItem.Delete()
            End If

            commandItem = toolbarAsControl.Find(commandId4, False)
            If Not commandItem Is Nothing Then
                commandItem.Delete()
            End If

            commandItem = toolbarAsControl.Find(commandId5, False)
            If Not commandItem Is Nothing Then
                commandItem.Delete()
            End If
            CType(toolbarAsControl, ICommandItem).Refresh()

            'Add commands to the toolbar and check for invalid UIDs
            Dim newBar As ICommandBar = TryCast( _
                toolbarAsControl.Find(commandId1, False), ICommandBar)
            Dim newGroupBarItem As ICommandItem = toolbarAsControl.Find(commandId1, False)
            ' The anchor EditSelMenu1 stays on the bar. Its index is taken after the deletions,
            ' which move it. It was confirmed present before the deletions.
            Dim newGroupBarIndex As Long = newGroupBarItem.Index

            'create a new group/toolbar
            Dim barAsItem As ICommandItem = toolbarAsControl.Add(commandId2, newGroupBarIndex)


            'Set the group to True on the group toolbar 
            Dim commandItem1 As ICommandItem = toolbarAsControl.Find(commandId2, False)
            If commandItem1 Is Nothing Then
                Exit Sub
            End If
            ' Group = True draws a separator before the item, and it then becomes the current
            ' tool.
            commandItem1.Group = True
            application.CurrentTool = commandItem1
            CType(toolbarAsControl, ICommandItem).Refresh()

        Catch e As Exception
            MsgBox(Err.Description & "Err.Number: " & errorHandlerCode)
        End Try
    End Sub

End Class
End Namespace
