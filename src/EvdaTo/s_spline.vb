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
''' Button that swaps a set of items on the ObnoTix_Editor_menu bar for one grouped item and makes
''' that item the active tool.
''' </summary>
<ComClass(s_spline.ClassId, s_spline.InterfaceId, s_spline.EventsId), _
ProgId("RenveTia10.s_spline") _
> Public NotInheritable Class s_spline : Inherits BaseCommand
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
        ' Doubled braces become literal braces, so this class gives
        ' "HKEY_CLASSES_ROOT\CLSID\{818ccd2f-7fcf-4dc7-ad3e-32101b143536}".
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Registering under the ArcMap commands category is what lists this button for
        ' customization.
        MxCommands.Register(sKey)
    End Sub
    Private Shared Sub Unregister(ByVal registerType As Type)
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(sKey)
    End Sub
#End Region

    ''' <summary>
    ''' These GUIDs identify the class to COM once registered; changing them makes ArcMap see a
    ''' different command.
    ''' </summary>
    Public Const ClassId As String = "818ccd2f-7fcf-4dc7-ad3e-32101b143536"
    Public Const InterfaceId As String = "b4146b56-55d7-4c18-867f-d60510ee3a81"
    Public Const EventsId As String = "365f82f7-e11e-4254-a07d-cc92a6e79739"

    Public Sub New()
        MyBase.m_category = "ObnoTix"
        MyBase.m_caption = "Spline feature"
        MyBase.m_message = "Select a line to convert to spline"
        MyBase.m_toolTip = "Select a line to convert to spline"
        ' Other commands find this button on a bar by this string.
        MyBase.m_name = "ObnoTix_edit_tools_s_spline"
        MyBase.m_checked = False

        MyBase.m_bitmap = ImageResources.draw_spline1
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not (hook Is Nothing) Then
            ' OnClick reads the application from this shared field, so it depends on OnCreate
            ' having run first.
            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MapSession.MxApplication = CType(hook, IMxApplication)
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False

            End If
        End If

    End Sub

    Public Overrides Sub OnClick()

        Dim errorHandlerCode As Long
        Dim commandUID As UID = New UID
        Try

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

            Dim methodUID As New UID

            'Initialize UIDs for the toolbar commands we need to work with
            methodUID.Value = "ObnoTix_edit_tools_c_Circle1"
            Dim commandId5 As New UID
            commandId5.Value = "ObnoTix_edit_tools_c_spline"
            Dim commandId4 As New UID
            commandId4.Value = "ObnoTix_edit_tools_BoxSplit3"
            Dim commandId3 As New UID
            ' commandId3 is deleted below and then added again, so repeated clicks leave a single
            ' copy of it on the bar.
            commandId3.Value = "ObnoTix_Editor_edit_tools2"
            Dim commandId2 As New UID
            commandId2.Value = "ObnoTix_edit_DrawAttrib"
            Dim commandId1 As New UID
            commandId1.Value = "ObnoTix_EditSelMenu1"
            Dim commandId7 As New UID
            commandId7.Value = "ObnoTix_edit_tools_command7"
            Dim commandItem As ICommandItem

            If toolbarAsControl.Find(methodUID, False) Is Nothing Then
                Exit Sub
            End If

            errorHandlerCode = 2
            'Get commmand items so that we can delete the items to start with
            commandItem = toolbarAsControl.Find(commandId5, False)
            If Not commandItem Is Nothing Then
                commandItem.Delete()
            End If


            commandItem = toolbarAsControl.Find(commandId4, False)
            If Not commandItem Is Nothing Then
                commandItem.Delete()
            End If


            commandItem = toolbarAsControl.Find(commandId3, False)
            If Not commandItem Is Nothing Then
                commandItem.Delete()
            End If
            commandItem = toolbarAsControl.Find(commandId2, False)
            If Not commandItem Is Nothing Then
                commandItem.Delete()
            End If
            commandItem = toolbarAsControl.Find(commandId1, False)
            If Not commandItem Is Nothing Then
                commandItem.Delete()
            End If
            commandItem = toolbarAsControl.Find(commandId7, False)
            If Not commandItem Is Nothing Then
                commandItem.Delete()
            End If
            CType(toolbarAsControl, ICommandItem).Refresh()

            'Add commands to the toolbar and check for invalid UIDs
            Dim newBar As ICommandBar = TryCast( _
                toolbarAsControl.Find(methodUID, False), ICommandBar)
            Dim newGroupBarItem As ICommandItem = toolbarAsControl.Find(methodUID, False)
            ' The methodUID anchor is never deleted. Its index is read only after the deletions,
            ' because removing items ahead of it shifts its position. The anchor was confirmed
            ' present before the deletions.
            Dim newGroupBarIndex As Long = newGroupBarItem.Index

            'create a new group/toolbar
            Dim barAsItem As ICommandItem = toolbarAsControl.Add(commandId3, newGroupBarIndex)


            'Set the group to True on the group toolbar 
            Dim commandItem1 As ICommandItem = toolbarAsControl.Find(commandId3, False)
            If commandItem1 Is Nothing Then
                Exit Sub
            End If
            ' Group = True makes the item start a group, so a separator is drawn before it.
            commandItem1.Group = True
            application.CurrentTool = commandItem1

            CType(toolbarAsControl, ICommandItem).Refresh()


        Catch e As Exception
            MsgBox(Err.Description & "Err.Number: " & errorHandlerCode)
        End Try
    End Sub
End Class
End Namespace
