' Swaps the vertex-splitter command onto the main toolbar and makes it the active tool. OnCreate
' saves an IMxApplication hook in the shared MapSession.MxApplication, which OnClick uses to reach
' the document's command bars. OnClick removes the three splitter buttons, the menu and the
' add-route button, inserts the vertex splitter at the tool stack's index, begins a group and
' selects it, updating lCurrentLine at each stage so an error message shows how far it got.
' Registration places the class in the ArcMap commands category.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports Support

Namespace EvdaTo
  ''' <summary>
  ''' The constants below supply the COM identity, and the ProgId is the name used to create the
  ''' class.
  ''' </summary>
  <ComClass(splitVertex.ClassId, splitVertex.InterfaceId, splitVertex.EventsId), _
    ProgId("RenveTia10.splitVertex")> _
  Public NotInheritable Class splitVertex
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "692e63f4-ac07-4417-a16b-0ea0685efe79"
    Public Const InterfaceId As String = "9f355435-51d3-4af4-8bc0-969c06f38979"
    Public Const EventsId As String = "47321928-87e0-40c4-bbf2-3b2d0f7bc09d"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called when the assembly is registered for COM; it only forwards to the category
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
      ' A Guid formats without braces, so the doubled braces add them and this class yields
      ' HKEY_CLASSES_ROOT\CLSID\{692e63f4-ac07-4417-a16b-0ea0685efe79}.
      Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
      ' MxCommands registration lists the command in ArcMap; Unregister below removes the same
      ' key.
      MxCommands.Register(sKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
      Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
      MxCommands.Unregister(sKey)
    End Sub

#End Region

    ''' <summary>
    ''' As with the other splitters, only caption, name and bitmap are specific; the remaining text
    ''' is shared general resources.
    ''' </summary>
    Public Sub New()
      MyBase.m_category = My.Resources.nortenix_gen_category
      MyBase.m_caption = My.Resources.nortenix_CmdSplitVertex_Caption
      MyBase.m_message = My.Resources.nortenix_gen_description
      MyBase.m_toolTip = My.Resources.nortenix_gen_description
      MyBase.m_name = My.Resources.nortenix_CmdSplitVertex_Name
      MyBase.m_checked = False
      MyBase.m_bitmap = ImageResources.split_vertex
    End Sub

#Region "Overridden Class Methods"
    ''' <summary>
    ''' A Nothing hook changes nothing, an IMxApplication hook enables the command and any other
    ''' hook disables it.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
      If Not hook Is Nothing Then
        If TypeOf hook Is IMxApplication Then
          ' The shared MapSession.MxApplication is what OnClick later reads, and any command
          ' created with an ArcMap hook overwrites it.
          MapSession.MxApplication = CType(hook, IMxApplication)
          MyBase.m_enabled = True
        Else
          MyBase.m_enabled = False
        End If
      End If
    End Sub

    Public Overrides Sub OnClick()
      ' Checkpoint shown in the error box after the ErrLine text: 1 at start, 2 before the
      ' deletions, 3 before the first refresh, then 31 to 36 through the insertion and selection
      ' steps.
      Dim lCurrentLine As Long
      Dim pNewUID As UID = New UID
      Try
        lCurrentLine = 1

        Dim pDoc As IDocument
        Dim pApp As IApplication
        pApp = CType(MapSession.MxApplication, IApplication)
        pDoc = pApp.Document
        Dim pNORTENIXToolsBar As ICommandBar
        ' The bar is found by its resource name; if it is not loaded the method exits without
        ' changes.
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
        ' From here a failure reports 2, so an error in the deletions can be told apart from one
        ' in the setup above.
        lCurrentLine = 2
        Dim pCommandItem As ICommandItem
        ' Each item is deleted only when found, and the vertex splitter is removed too, so a
        ' repeat click leaves one copy.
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

        lCurrentLine = 3
        ' Redraws the bar after the deletions; another Refresh follows once the new button is in
        ' place.
        CType(pNORTENIXToolsBar, ICommandItem).Refresh()

        ' Errors while locating the tool stack or reading its index report 31.
        lCurrentLine = 31
        Dim pSplitSubbar As ICommandBar
        pSplitSubbar = TryCast(pNORTENIXToolsBar.Find(pNORTENIXToolsBarUID, False), ICommandBar)
        Dim pSplitSubbarLayer As ICommandItem
        pSplitSubbarLayer = pNORTENIXToolsBar.Find(pNORTENIXToolsBarUID, False)
        Dim pSplitSubbarIndex As Long
        ' The index is read after the deletions, so it already accounts for items removed before
        ' the stack; the vertex splitter is inserted there.
        pSplitSubbarIndex = pSplitSubbarLayer.Index
        lCurrentLine = 32
        ' Add's return value goes into this variable, but the button is then looked up again by
        ' its UID.
        pSplitSubbarLayer = pNORTENIXToolsBar.Add(pNORTENIXToolVertexSplitterGUID, pSplitSubbarIndex)
        pCommandItem = pNORTENIXToolsBar.Find(pNORTENIXToolVertexSplitterGUID, False)
        lCurrentLine = 33
        ' Without a findable button the method stops at checkpoint 33, with the five items removed
        ' and no tool set.
        If pCommandItem Is Nothing Then
          Exit Sub
        End If
        lCurrentLine = 34
        ' Marking the button as a group start draws a separator before it.
        pCommandItem.Group = True
        lCurrentLine = 35
        ' Activates the inserted vertex splitter; a failure here reports 35.
        pApp.CurrentTool = pCommandItem
        lCurrentLine = 36
        ' Final redraw with the new button; an error here reports 36.
        CType(pNORTENIXToolsBar, ICommandItem).Refresh()

      Catch objException As Exception
        ' The box combines Err.Description, the caught exception's message, with the ErrLine
        ' resource and the last checkpoint, for example 32 if the insertion failed.
        Dim result As MsgBoxResult = MsgBox(Err.Description & My.Resources.nortenix_gen_ErrLine & lCurrentLine)
      End Try

    End Sub
#End Region
  End Class
End Namespace
