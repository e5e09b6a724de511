' Places the middle-splitter command on the main toolbar and makes it the active tool, in place of
' whatever splitter buttons were showing. OnCreate stores the host application in the shared
' MapSession.MxApplication, and OnClick reads it back, so a click depends on some command's
' OnCreate having received an IMxApplication. OnClick removes five known items from the toolbar,
' inserts this command at the tool stack's index, starts a group there and selects it.
' Registration adds the class to the ArcMap commands category.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports Support

Namespace EvdaTo
  ''' <summary>
  ''' The three GUID constants below give the COM identity, and the ProgId is the name COM clients
  ''' create it by.
  ''' </summary>
  <ComClass(splitMiddle.ClassId, splitMiddle.InterfaceId, splitMiddle.EventsId), _
  ProgId("RenveTia10.splitMiddle")> _
  Public NotInheritable Class splitMiddle
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "9144b1a5-2d9e-4999-a1d4-a01cd3432369"
    Public Const InterfaceId As String = "8b7b9556-acd6-46c9-98ef-f7b1cfb44958"
    Public Const EventsId As String = "089b05e8-d695-4e9e-9181-f4e8dd733274"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and only forwards to the ArcMap category
    ''' registration below.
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
      ' This gives HKEY_CLASSES_ROOT\CLSID\{9144b1a5-2d9e-4999-a1d4-a01cd3432369}; a Guid formats
      ' without braces, so the doubled braces add them.
      Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
      ' Registering under the MxCommands category is what lists the command in ArcMap; Unregister
      ' below removes the same key.
      MxCommands.Register(sKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
      Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
      MxCommands.Unregister(sKey)
    End Sub

#End Region

    ''' <summary>
    ''' Caption, name and bitmap are specific to this command, while category, message and tooltip
    ''' share the general resources used by all three splitters.
    ''' </summary>
    Public Sub New()
      MyBase.m_category = My.Resources.nortenix_gen_category
      MyBase.m_caption = My.Resources.nortenix_CmdSplitMiddle_Caption
      MyBase.m_message = My.Resources.nortenix_gen_description
      MyBase.m_toolTip = My.Resources.nortenix_gen_description
      MyBase.m_name = My.Resources.nortenix_CmdSplitMiddle_Name
      MyBase.m_checked = False
      MyBase.m_bitmap = ImageResources.split_middle
    End Sub

#Region "Overridden Class Methods"
    ''' <summary>
    ''' A Nothing hook leaves m_enabled at the base class value; any other hook that is not an
    ''' IMxApplication disables the command.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
      If Not hook Is Nothing Then
        If TypeOf hook Is IMxApplication Then
          ' This shared property is read by every OnClick, so the most recent command created with
          ' an ArcMap hook decides which application they act on.
          MapSession.MxApplication = CType(hook, IMxApplication)
          MyBase.m_enabled = True
        Else
          MyBase.m_enabled = False
        End If
      End If
    End Sub

    Public Overrides Sub OnClick()
      ' The error message appends this value after the ErrLine text; nothing here moves it past 1,
      ' so any failure in this method reports 1.
      Dim lCurrentLine As Long
      Dim pNewUID As UID = New UID
      Try
        lCurrentLine = 1

        Dim pDoc As IDocument
        Dim pApp As IApplication
        pApp = CType(MapSession.MxApplication, IApplication)
        pDoc = pApp.Document
        Dim pNORTENIXToolsBar As ICommandBar
        ' The toolbar is looked up by its resource name; if it is not loaded the click ends with
        ' no change.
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
        ' Each lookup deletes its button only when found, so a bar already missing some of them is
        ' handled; this command's own button is removed too, so repeated clicks leave a single
        ' copy.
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


        CType(pNORTENIXToolsBar, ICommandItem).Refresh()

        Dim pSplitSubbar As ICommandBar
        pSplitSubbar = TryCast(pNORTENIXToolsBar.Find(pNORTENIXToolsBarUID, False), ICommandBar)
        Dim pSplitSubbarLayer As ICommandItem
        pSplitSubbarLayer = pNORTENIXToolsBar.Find(pNORTENIXToolsBarUID, False)
        Dim pSplitSubbarIndex As Long
        ' The stack's index is read after the deletions, so it reflects the shortened bar; for
        ' example a stack at index 3 puts the middle splitter at index 3.
        pSplitSubbarIndex = pSplitSubbarLayer.Index
        pNORTENIXToolsBar.Add(pNORTENIXToolMiddleSplitterGUID, pSplitSubbarIndex)
        pCommandItem = pNORTENIXToolsBar.Find(pNORTENIXToolMiddleSplitterGUID, False)
        ' If the inserted button cannot be found, the method ends without setting a tool, leaving
        ' the bar with the five items removed.
        If pCommandItem Is Nothing Then
          Exit Sub
        End If
        ' Group = True marks the button as the start of a group, so the bar draws a separator
        ' before it.
        pCommandItem.Group = True
        ' Making it the current tool means one click both shows and activates the middle splitter.
        pApp.CurrentTool = pCommandItem
        CType(pNORTENIXToolsBar, ICommandItem).Refresh()



      Catch objException As Exception
        ' Err.Description holds the caught exception's message, so the box shows that text, then
        ' the ErrLine resource, then lCurrentLine.
        Dim result As MsgBoxResult = MsgBox(Err.Description & My.Resources.nortenix_gen_ErrLine & lCurrentLine)
      End Try

    End Sub
#End Region

  End Class
End Namespace
