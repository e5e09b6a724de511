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
''' Select-by-extent button that replaces the distance menu and related items on the
''' ObnoTix_Editor_menu bar and activates the distance menu.
''' </summary>
<ComClass(selBox.ClassId, selBox.InterfaceId, selBox.EventsId), _
ProgId("RenveTia10.selBox") _
> Public NotInheritable Class selBox : Inherits BaseCommand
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
        ' For this class the key is "HKEY_CLASSES_ROOT\CLSID\{09c11a94-d1cc-417c-9b5b-53e1ecef5d41}".
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(sKey)
    End Sub
    Private Shared Sub Unregister(ByVal registerType As Type)
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(sKey)
    End Sub
#End Region

    Public Const ClassId As String = "09c11a94-d1cc-417c-9b5b-53e1ecef5d41"
    Public Const InterfaceId As String = "badb4a50-f758-4ce9-a6c1-ec6b150b9b41"
    Public Const EventsId As String = "1cc4b691-81f7-4c69-be93-00b9d470c9c2"

    Public Sub New()
        MyBase.m_category = "ObnoTix"
        MyBase.m_caption = "Select Extent "
        MyBase.m_message = "Select Extent"
        MyBase.m_toolTip = "Select Extent"
        ' commandId3 in OnClick uses this same string, so clicking removes this button itself from
        ' the bar.
        MyBase.m_name = "ObnoTix_select_box"
        MyBase.m_checked = False

        MyBase.m_bitmap = ImageResources.select_by_rect
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)

        If hook Is Nothing Then
            Exit Sub
        End If
        ' OnClick takes the application from this shared field and needs OnCreate to have stored
        ' it.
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


            ' Any failure after this point reports "Err.Number: 1".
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
            commandId2.Value = "ObnoTix_AttributeLink_selTogglMexmenu1"
            Dim commandId4 As New UID
            ' commandId4 is deleted below and then added again, so repeated clicks keep one copy
            ' of the distance menu.
            commandId4.Value = "ObnoTix_DistanceMenu1"
            Dim commandId5 As New UID
            commandId5.Value = "esriArcMapUI.MxCustomToolBox"

            Dim commandId3 As New UID
            commandId3.Value = "ObnoTix_select_box"
            Dim commandItem As ICommandItem

            If toolbarAsControl.Find(commandId1, False) Is Nothing Then
                Exit Sub
            End If

            ' Items that are not on the bar are skipped, so the removals work in any starting
            ' layout.
            commandItem = toolbarAsControl.Find(commandId2, False)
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
            commandItem = toolbarAsControl.Find(commandId3, False)
            If Not commandItem Is Nothing Then
                commandItem.Delete()
            End If
            CType(toolbarAsControl, ICommandItem).Refresh()

            'Add commands to the toolbar and check for invalid UIDs
            Dim newBar As ICommandBar = TryCast( _
                toolbarAsControl.Find(commandId1, False), ICommandBar)

            Dim newGroupBarItem As ICommandItem = toolbarAsControl.Find(commandId1, False)
            ' EditSelMenu1 is the anchor and is not deleted. Its index is read after the deletions
            ' because they shift positions. It was confirmed present before the deletions.
            Dim newGroupBarIndex As Long = newGroupBarItem.Index

            'create a new toolbar
            Dim barAsItem As ICommandItem = toolbarAsControl.Add(commandId4, newGroupBarIndex)


            'Set the group to True on the AttribLink Toollbar
            Dim commandItem1 As ICommandItem = toolbarAsControl.Find(commandId4, False)
            If commandItem1 Is Nothing Then
                Exit Sub
            End If
            ' Starting a group draws a separator before the distance menu.
            commandItem1.Group = True
            application.CurrentTool = commandItem1
            CType(toolbarAsControl, ICommandItem).Refresh()

        Catch e As Exception
            MsgBox(Err.Description & "Err.Number: " & errorHandlerCode)
        End Try
    End Sub

End Class
End Namespace
