' Provides an ArcMap command that, when clicked, rearranges the "EvdaTo" toolbar around its sketch
' menu. It deletes earlier entries found by fixed ProgID strings, inserts the
' "EvdaTo.bezierLineModifierFin" entry at the sketch menu's position and makes it the current
' tool. OnCreate stores the ArcMap application in MapSession.MxApplication, and OnClick reads it
' back from there, so OnCreate must have run with an ArcMap hook. Registration places the class in
' the ArcMap commands category. A counter records how far the click got, and any exception is
' shown with it in a message box.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports Support


Namespace EvdaTo
''' <summary>
''' COM-visible ArcMap command that puts the curve smoothing tool in front of the sketch menu on the
''' "EvdaTo" toolbar and activates it. The Guid, ClassId and the first ComClass argument must stay
''' equal.
''' </summary>
<ComClass("0c85c2dc-6b72-4121-b8c4-02646df33f75", "20bf3e6a-3ae2-4705-ba89-427fc5876f80", "e5508be1-f150-4db5-b182-936c9a327097"), _
ProgId("RenveTia10.smootBezier")> _
Public NotInheritable Class smootBezier
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These must equal the three ComClass arguments in the same order; changing only one splits
    ''' the COM identity of the command.
    ''' </summary>
    Public Const ClassId As String = "0c85c2dc-6b72-4121-b8c4-02646df33f75"
    Public Const InterfaceId As String = "20bf3e6a-3ae2-4705-ba89-427fc5876f80"
    Public Const EventsId As String = "e5508be1-f150-4db5-b182-936c9a327097"
#End Region

    '
    ' Registration for ArcGIS Command Category
    '
   
#Region "ArcGIS Component Category Registration"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, with the type being registered;
    ''' ComVisible(False) keeps it off the COM interface.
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
        ' Doubled braces become literal braces, so the GUID 0c85c2dc-6b72-4121-b8c4-02646df33f75
        ' gives HKEY_CLASSES_ROOT\CLSID\{0c85c2dc-6b72-4121-b8c4-02646df33f75}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' MxCommands is the ArcMap command category, so the command appears among ArcMap's
        ' commands.
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Unregistration must use the same key and category as registration to remove the entry.
        MxCommands.Unregister(regKey)
    End Sub

#End Region
    ''' <summary>
    ''' Visual Basic calls the base parameterless constructor before these assignments even though
    ''' no MyBase.New() is written. The category string matches the one in selPolygon and
    ''' selPolyline, so all three share a category.
    ''' </summary>
    Public Sub New()

        MyBase.m_category = CStr(Chr(82) & Chr(47) & Chr(192) & Chr(224) & Chr(84) & Chr(173) & Chr(167) & Chr(243) & Chr(107) & Chr(16) & Chr(244) & Chr(17) & Chr(26) & Chr(78) & Chr(192) & Chr(26) & Chr(177) & Chr(8) & Chr(0) & Chr(9) & Chr(231) & Chr(83) & Chr(52))
        MyBase.m_caption = CStr(Chr(228) & Chr(216) & Chr(199) & Chr(219) & Chr(140) & Chr(252) & Chr(136) & Chr(217) & Chr(106) & Chr(87) & Chr(219) & Chr(137) & Chr(134) & Chr(62) & Chr(55) & Chr(142) & Chr(130) & Chr(45) & Chr(140) & Chr(96) & Chr(133) & Chr(155) & Chr(71) & Chr(13))
        MyBase.m_message = CStr(Chr(104) & Chr(174) & Chr(236) & Chr(17) & Chr(236) & Chr(117) & Chr(218) & Chr(67) & Chr(133) & Chr(68) & Chr(212) & Chr(236) & Chr(106) & Chr(53) & Chr(188) & Chr(202) & Chr(166) & Chr(224) & Chr(163) & Chr(122) & Chr(202) & Chr(176) & Chr(238) & Chr(242))
        MyBase.m_toolTip = CStr(Chr(104) & Chr(174) & Chr(236) & Chr(17) & Chr(236) & Chr(117) & Chr(218) & Chr(67) & Chr(133) & Chr(68) & Chr(212) & Chr(236) & Chr(106) & Chr(53) & Chr(188) & Chr(202) & Chr(166) & Chr(224) & Chr(163) & Chr(122) & Chr(202) & Chr(176) & Chr(238) & Chr(242))
        MyBase.m_name = CStr(Chr(136) & Chr(47) & Chr(192) & Chr(224) & Chr(84) & Chr(215) & Chr(202) & Chr(96) & Chr(31) & Chr(28) & Chr(220) & Chr(133) & Chr(163) & Chr(51) & Chr(96) & Chr(121) & Chr(33) & Chr(244) & Chr(0) & Chr(28) & Chr(219) & Chr(246) & Chr(216) & Chr(65))
        m_checked = False
        m_bitmap = ImageResources.bezier7
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With a Nothing hook, the method returns and leaves m_enabled and MapSession as they
        ' were.
        If hook Is Nothing Then Exit Sub

        ' Disable if it is not in ArcMap.
        If TypeOf hook Is IMxApplication Then
            ' OnClick takes the application from here, so a click works only after an OnCreate
            ' that received an ArcMap hook.
            MapSession.MxApplication = CType(hook, IMxApplication)
            m_enabled = True
        Else
            m_enabled = False
        End If
    End Sub

    Public Overrides Sub OnClick()

        Dim lCount As Long
        ' '' normale Toolbar Abteilung
        Dim pUID As IUID = New UID

        Dim pItemFinish As ICommandItem

        Dim pGO_Bar As ICommandBar
        Dim pSketchBar As ICommandBar
        Dim pGO_Pos As Long

        Dim pFound As ICommandItem

        '' normale Toolbars

        Dim pApp1 As IApplication

        Dim pDoc1 As IDocument

        Dim pUID_f_All_Bar As IUID
        Dim pUID_f_Ermitteln As IUID
        Dim pUID_f_Vecorizer As IUID
        Dim pUID_f_TinPointCreator As IUID
        Dim newEditorUID As IUID
        Dim pUID_f_Extra1 As IUID
        Dim pUID_f_Extra2 As IUID

        Try
            lCount = 1
            pApp1 = CType(MapSession.MxApplication, IApplication)
            pDoc1 = pApp1.Document

            ' If the document has no toolbar named "EvdaTo", the click ends without changes.
            pGO_Bar = pDoc1.CommandBars.Find("EvdaTo")

            If pGO_Bar Is Nothing Then Exit Sub

            pUID_f_All_Bar = New UID
            ' UID.Value takes a ProgID string; each must match the ProgID its class is registered
            ' under, or Find and Add will not locate it.
            pUID_f_All_Bar.Value = "EvdaTo.SketchMenu"
            pUID_f_Ermitteln = New UID
            pUID_f_Ermitteln.Value = "EvdaTo.extrahiereLinien"
            pUID_f_Vecorizer = New UID
            pUID_f_Vecorizer.Value = "EvdaTo.Vektorisierer"
            pUID_f_TinPointCreator = New UID
            pUID_f_TinPointCreator.Value = "EvdaTo.TinPointCreator"
            newEditorUID = New UID
            newEditorUID.Value = "EvdaTo.bezierLineModifierFin"
            pUID_f_Extra1 = New UID
            pUID_f_Extra1.Value = ""
            pUID_f_Extra2 = New UID
            pUID_f_Extra2.Value = ""
            ' Without the sketch menu there is no insertion point, so the method leaves before
            ' deleting anything.
            If pGO_Bar.Find(pUID_f_All_Bar, False) Is Nothing Then Exit Sub
            lCount = 2
            ' *******************
            ' altes entfernen
            ' Toolbar entfernu

            pFound = pGO_Bar.Find(pUID_f_Ermitteln, False)
            ' Find with False searches only the bar's top-level items. This list does not include
            ' the selPolygon, selPolyline, excludePolygon or ETSelectByPolyline entries, so a tool
            ' inserted by those commands stays on the bar beside the new one.
            If (Not (pFound Is Nothing)) Then pFound.Delete()

            pFound = pGO_Bar.Find(pUID_f_Vecorizer, False)
            If (Not (pFound Is Nothing)) Then pFound.Delete()

            pFound = pGO_Bar.Find(pUID_f_TinPointCreator, False)
            If (Not (pFound Is Nothing)) Then pFound.Delete()
            ' *********************
            pFound = pGO_Bar.Find(newEditorUID, False)
            ' Deleting any earlier bezierLineModifierFin entry keeps repeated clicks from stacking
            ' copies of it.
            If (Not (pFound Is Nothing)) Then pFound.Delete()

            pFound = pGO_Bar.Find(pUID_f_Extra1, False)
            If (Not (pFound Is Nothing)) Then pFound.Delete()

            pFound = pGO_Bar.Find(pUID_f_Extra2, False)
            If (Not (pFound Is Nothing)) Then pFound.Delete()
            ' Redraws the bar after the deletions, before the new entry is placed.
            CType(pGO_Bar, ICommandItem).Refresh()
            '
            ' end altes entfernen
            ' *****************

            pSketchBar = TryCast(pGO_Bar.Find(pUID_f_All_Bar, False), ICommandBar)

            ' The index is read after the deletions, so it is the menu's current slot. Example:
            ' menu at 2 with one deleted item before it ends up at 1; Add at 1 inserts the tool
            ' there and the menu moves to 2.
            pItemFinish = pGO_Bar.Find(pUID_f_All_Bar, False)
            ' The sketch menu was confirmed present before the deletions, so its index can be
            ' read here.
            pGO_Pos = pItemFinish.Index


            pGO_Bar.Add(newEditorUID, pGO_Pos)
            pFound = pGO_Bar.Find(newEditorUID, False)
            ' If Add placed nothing, for example because the ProgID is not registered, the method
            ' stops before changing the current tool.
            If (pFound Is Nothing) Then Exit Sub
            ' Group = True makes the item start a new group, drawn with a separator before it.
            pFound.Group = True

            ' Makes the inserted item the active ArcMap tool for the next map interaction.
            pApp1.CurrentTool = pFound
            CType(pGO_Bar, ICommandItem).Refresh()
            ' '' end der normalen toolbar abteilung


        Catch ex As Exception
            ' The message ends in lCount: 1 while setting up, 2 once the bar is being changed.
            MsgBox(Err.Description & "" & lCount)
        End Try

    End Sub

   
End Class
End Namespace
