' Defines an ArcMap command that rearranges a command bar when it is clicked. The click removes
' several known items, inserts another item at the generalize command's position, starts a group
' there and makes that item the current tool. COM registration adds the class to the ArcMap
' commands category, using a key built from a resource string and the type GUID. OnCreate must run
' before OnClick, because it stores the hook application in MapSession and OnClick reads it from
' there. Any exception during the click is shown in a message box.
Imports System
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports stdole
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.systemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports Support

Namespace EvdaTo
''' <summary>
''' COM clients and the registry look the class up by this ProgId, and it is sealed so the COM
''' identity belongs to exactly this type.
''' </summary>
<ComClass(generalize.ClassId, generalize.InterfaceId, generalize.EventsId), ProgId("RenveTia10.generalize")> _
Public NotInheritable Class generalize
    Inherits BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "8641b474-9adc-4c51-a31c-daa684080bf9"
    Public Const InterfaceId As String = "1dbac461-7093-4cdb-a44b-661601b92385"
    Public Const EventsId As String = "35d239fe-43d4-4602-b722-fc2cee67f465"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' RegistrationServices calls this during install, passing this class's type; ComVisible(False)
    ''' keeps it off the COM interface.
    ''' </summary>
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
        ' The key is the format string from resource 1 with the class GUID substituted in;
        ' unregistration builds it the same way, so the same key is removed.
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(regKey)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region

#Region "Class Construction"
    Public Sub New()
        MyBase.New()

        ' Category, caption, message, tooltip and name all come from the resource table, and the
        ' message and tooltip share one entry.
        m_category = ResourceStrings.GetString(71)        '*** NAME ***
        m_caption = ResourceStrings.GetString(14120)           '*** NAME ***
        m_message = ResourceStrings.GetString(16004)   '*** NAME ***
        m_toolTip = ResourceStrings.GetString(16004)         '*** NAME ***
        m_name = ResourceStrings.GetString(16385)            '*** NAME ***
        m_checked = False
        m_bitmap = ImageResources.generalize7

    End Sub

#End Region

#Region "Overridden Class Methods"

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' A missing hook returns early without touching MapSession or m_enabled.
        If hook Is Nothing Then Exit Sub

        ' Stored in a shared slot because OnClick reads the application from there, not from the
        ' hook.
        ' Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            MapSession.MxApplication = CType(hook, IMxApplication)
            m_enabled = True
        Else
            m_enabled = False
        End If
    End Sub

    Public Overrides Sub OnClick()
        ' sngTime is a stage marker rather than a time: it is 1 while the UIDs are set up and 2
        ' once the bar edits start, and the error message reports it.
        Dim sngTime As Long
        Try
            sngTime = 1
            Dim app As IApplication = CType(MapSession.MxApplication, IApplication)
            Dim doc As ESRI.ArcGIS.Framework.IDocument = app.Document

            Dim cmb As ESRI.ArcGIS.Framework.ICommandBar
            cmb = CType(doc.CommandBars.Find(ResourceStrings.GetString(15601), False, False), ESRI.ArcGIS.Framework.ICommandBar)
            ' Every later step edits this bar, so if it can't be found the click does nothing.
            If cmb Is Nothing Then Return

            Dim CMD_generalize_ID As New UID 'generalize duplicate lines
            CMD_generalize_ID.Value = ResourceStrings.GetString(15632)       '*** ID ***
            ' The click also stops unless the generalize command is on this bar, because that
            ' command's position anchors the insert below.
            If cmb.Find(CMD_generalize_ID, False) Is Nothing Then Return
            Dim toolbar_id As New UID  'toolbar with tool
            toolbar_id.Value = ResourceStrings.GetString(15673)              '*** ID ***
            Dim toolbar_group_id As New UID  'menu with toolbar
            toolbar_group_id.Value = ResourceStrings.GetString(15724)        '*** ID ***
            Dim tools_menu_id As New UID  'tools menu
            tools_menu_id.Value = ResourceStrings.GetString(15769)           '*** ID ***
            Dim CMD_reshape_uncheck As New UID  'reshape uncheck
            CMD_reshape_uncheck.Value = ResourceStrings.GetString(15828)     '*** ID ***
            Dim CMD_undo_uncheck As New UID  'undo uncheck
            CMD_undo_uncheck.Value = ResourceStrings.GetString(15883)        '*** ID ***
            Dim CMD_redo_uncheck As New UID  'redo uncheck
            CMD_redo_uncheck.Value = ResourceStrings.GetString(15940)        '*** ID ***

            Dim itm_temp As ESRI.ArcGIS.Framework.ICommandItem
            sngTime = 2
            ' Removes the item this click adds, along with the other listed entries, so that
            ' repeated clicks do not leave duplicates; Find returns Nothing for absent items, and
            ' those are skipped.
            itm_temp = cmb.Find(toolbar_id, False)
            If Not itm_temp Is Nothing Then itm_temp.Delete()

            itm_temp = cmb.Find(toolbar_group_id, False)
            If Not itm_temp Is Nothing Then itm_temp.Delete()

            itm_temp = cmb.Find(tools_menu_id, False)
            If Not itm_temp Is Nothing Then itm_temp.Delete()


            itm_temp = cmb.Find(CMD_reshape_uncheck, False)
            If Not itm_temp Is Nothing Then itm_temp.Delete()
            itm_temp = cmb.Find(CMD_undo_uncheck, False)
            If Not itm_temp Is Nothing Then itm_temp.Delete()
            itm_temp = cmb.Find(CMD_redo_uncheck, False)
            If Not itm_temp Is Nothing Then itm_temp.Delete()


            ' Redraws the bar so the deletions appear before the new item is added.
            CType(cmb, ESRI.ArcGIS.Framework.ICommandItem).Refresh()

            Dim tools_menu As ESRI.ArcGIS.Framework.ICommandBar = TryCast(cmb.Find(CMD_generalize_ID, False),
                                                           ESRI.ArcGIS.Framework.ICommandBar)
            Dim itm_batch As ESRI.ArcGIS.Framework.ICommandItem = cmb.Find(CMD_generalize_ID, False)
            ' The index is read after the deletions. For example, if generalize sits at 4, Add
            ' puts the new item at 4 and generalize moves to 5.
            Dim idx As Long = itm_batch.Index

            cmb.Add(toolbar_id, idx)

            Dim itm As ESRI.ArcGIS.Framework.ICommandItem = cmb.Find(toolbar_id, False)
            If itm Is Nothing Then Exit Sub
            ' Group = True starts a new group at this item, so the bar shows a separator before
            ' it.
            itm.Group = True

            ' Makes the inserted item the active tool in ArcMap.
            app.CurrentTool = itm

            CType(cmb, ESRI.ArcGIS.Framework.ICommandItem).Refresh()

        Catch ex As Exception
            ' Err.Description holds the exception text, and the stage number shows whether the
            ' failure came before or during the bar edits.
            MsgBox(Err.Description & ResourceStrings.GetString(15997) & sngTime)
        End Try
    End Sub

#End Region

End Class
End Namespace
