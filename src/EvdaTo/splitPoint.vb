' Puts the point-splitter command on the main toolbar as the active tool, replacing the other
' splitter buttons there. The host application reaches OnClick only through
' MapSession.MxApplication, which OnCreate sets when given an IMxApplication hook. OnClick deletes
' the point, middle and vertex splitter buttons, the menu and the add-route button, inserts the
' point splitter where the tool stack sits, starts a group and selects it. Registration and
' unregistration add and remove the class in the ArcMap commands category.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports Support

Namespace EvdaTo
  ''' <summary>
  ''' COM identity comes from the three constants below; the ProgId is the creatable name.
  ''' </summary>
  <ComClass(splitPoint.ClassId, splitPoint.InterfaceId, splitPoint.EventsId), _
      ProgId("RenveTia10.splitPoint")> _
  Public NotInheritable Class splitPoint
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "7cc387cb-0cb2-45b6-8eb5-4b43aada7397"
    Public Const InterfaceId As String = "47152646-03b2-4b11-bfcc-22757957f9f7"
    Public Const EventsId As String = "9741ea72-1f74-4f4b-99d6-7b75e7d3eaaf"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Invoked during COM registration of the assembly; it only hands over to the category
    ''' registration.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
      ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
      ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
      ' For this class the key comes out as
      ' HKEY_CLASSES_ROOT\CLSID\{7cc387cb-0cb2-45b6-8eb5-4b43aada7397}.
      Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
      ' The MxCommands category is what makes ArcMap offer this command; the matching Unregister
      ' uses the identical key.
      MxCommands.Register(sKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
      Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
      MxCommands.Unregister(sKey)
    End Sub

#End Region

    ''' <summary>
    ''' Only caption, name and bitmap differ from the other splitters; category, message and tooltip
    ''' come from shared general resources.
    ''' </summary>
    Public Sub New()
      MyBase.m_category = My.Resources.nortenix_gen_category
      MyBase.m_caption = My.Resources.nortenix_CmdSplitPoint_Caption
      MyBase.m_message = My.Resources.nortenix_gen_description
      MyBase.m_toolTip = My.Resources.nortenix_gen_description
      MyBase.m_name = My.Resources.nortenix_CmdSplitPoint_Name
      MyBase.m_checked = False
      MyBase.m_bitmap = ImageResources.split_point
    End Sub

#Region "Overridden Class Methods"
    ''' <summary>
    ''' With a Nothing hook the enabled state is left as the base class set it; a non-ArcMap hook
    ''' disables the command.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
      If Not hook Is Nothing Then
        If TypeOf hook Is IMxApplication Then
          ' Shared with the other commands, so whichever was created last with an ArcMap hook
          ' supplies the application used by OnClick.
          MapSession.MxApplication = CType(hook, IMxApplication)
          MyBase.m_enabled = True
        Else
          MyBase.m_enabled = False
        End If
      End If
    End Sub

    Public Overrides Sub OnClick()
      ' Reported after the ErrLine text in the error box; it is only ever set to 1 in this method.
      Dim lCurrentLine As Long
      Dim pNewUID As UID = New UID
      Try
        lCurrentLine = 1

        Dim pDoc As IDocument
        Dim pApp As IApplication
        pApp = CType(MapSession.MxApplication, IApplication)
        pDoc = pApp.Document
        Dim pNORTENIXToolsBar As ICommandBar
        ' Lookup is by the toolbar's resource name; when that bar is absent the method returns
        ' without changes.
        pNORTENIXToolsBar = CType(pDoc.CommandBars.Find(My.Resources.nortenix_MainToolbar_Name), ICommandBar)
        If pNORTENIXToolsBar Is Nothing Then Exit Sub

        Dim pNORTENIXToolsBarUID As UID
        pNORTENIXToolsBarUID = New UID : pNORTENIXToolsBarUID.Value = My.Resources.nortenix_MainToolStack_Guid
        Dim pNORTENIXToolPointSplitterGUID As UID
        pNORTENIXToolPointSplitterGUID = New UID : pNORTENIXToolPointSplitterGUID.Value = My.Resources.nortenix_CmdSplitPoint_guid
        Dim pNORTENIXToolMiddleSplitterGUID As UID
        pNORTENIXToolMiddleSplitterGUID = New UID : pNORTENIXToolMiddleSplitterGUID.Value = My.Resources.nortenix_CmdSplitMiddle_guid
        Dim pNORTENIXToolVertexSplitterGUID As UID
        pNORTENIXToolVertexSplitterGUID = New UID : pNORTENIXToolVertexSplitterGUID.Value = My.Resources.nortenix_CmdSplitVertex_guid
        Dim pNORTENIXToolMenuGUID As UID
        pNORTENIXToolMenuGUID = New UID : pNORTENIXToolMenuGUID.Value = My.Resources.nortenix_GeoTools_MenuUID
        Dim pNORTENIXToolAddingGUID As UID
        pNORTENIXToolAddingGUID = New UID : pNORTENIXToolAddingGUID.Value = My.Resources.nortenix_CmdAddRoute_guid
        Dim pCommandItem As ICommandItem
        ' Five guarded deletes, each skipped when its item is not on the bar; deleting the point
        ' splitter as well keeps a second click from adding a duplicate.
        pCommandItem = pNORTENIXToolsBar.Find(pNORTENIXToolPointSplitterGUID, False)
        If Not pCommandItem Is Nothing Then pCommandItem.Delete()
        pCommandItem = pNORTENIXToolsBar.Find(pNORTENIXToolMiddleSplitterGUID, False)
        If Not pCommandItem Is Nothing Then pCommandItem.Delete()
        pCommandItem = pNORTENIXToolsBar.Find(pNORTENIXToolVertexSplitterGUID, False)
        If Not pCommandItem Is Nothing Then pCommandItem.Delete()
        pCommandItem = pNORTENIXToolsBar.Find(pNORTENIXToolMenuGUID, False)
        If Not pCommandItem Is Nothing Then pCommandItem.Delete()
        pCommandItem = pNORTENIXToolsBar.Find(pNORTENIXToolAddingGUID, False)
        If Not pCommandItem Is Nothing Then pCommandItem.Delete()

        ' Redraws the bar after the removals; a second Refresh follows the insertion.
        CType(pNORTENIXToolsBar, ICommandItem).Refresh()

        Dim pSplitSubbar As ICommandBar
        pSplitSubbar = TryCast(pNORTENIXToolsBar.Find(pNORTENIXToolsBarUID, False), ICommandBar)
        Dim pSplitSubbarLayer As ICommandItem
        pSplitSubbarLayer = pNORTENIXToolsBar.Find(pNORTENIXToolsBarUID, False)
        Dim pSplitSubbarIndex As Long
        ' The stack's index is taken after the deletions, so removals in front of it have already
        ' lowered it; the point splitter is then inserted at that same index.
        pSplitSubbarIndex = pSplitSubbarLayer.Index
        ' Add returns the new item into this variable, but the code finds the button again by its
        ' UID before using it.
        pSplitSubbarLayer = pNORTENIXToolsBar.Add(pNORTENIXToolPointSplitterGUID, pSplitSubbarIndex)
        pCommandItem = pNORTENIXToolsBar.Find(pNORTENIXToolPointSplitterGUID, False)
        ' When the inserted button cannot be found, no tool is set and the bar keeps the five
        ' items removed.
        If pCommandItem Is Nothing Then
          Exit Sub
        End If
        ' Starting a group puts a separator in front of the point splitter on the toolbar.
        pCommandItem.Group = True
        ' The freshly placed button becomes the active tool, so the user can split at once.
        pApp.CurrentTool = pCommandItem
        CType(pNORTENIXToolsBar, ICommandItem).Refresh()


      Catch objException As Exception
        ' Err.Description carries the caught exception's message, shown with the ErrLine resource
        ' and lCurrentLine.
        MsgBox(Err.Description & My.Resources.nortenix_gen_ErrLine & lCurrentLine)
      End Try
    End Sub
#End Region
  End Class
End Namespace
