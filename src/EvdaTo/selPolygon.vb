' Provides an ArcMap command that, when clicked, rearranges the "EvdaTo" toolbar around its sketch
' menu. It deletes earlier tool entries found by fixed ProgID strings, inserts the
' "EvdaTo.excludePolygon" entry at the sketch menu's position and makes that entry the current
' tool. OnCreate stores the ArcMap application in MapSession.MxApplication, and OnClick reads it
' back from there, so OnCreate must run with an ArcMap hook before a click can work. Registration
' puts the class in the ArcMap commands category. Any exception during the click is caught and
' shown in a message box.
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
''' COM-visible ArcMap command that puts an editing tool in front of the sketch menu on the
''' "EvdaTo" toolbar and activates it. The Guid here, ClassId and the first ComClass argument must
''' stay equal.
''' </summary>
<ComClass("5db5ba64-790f-48dd-88fc-ac33b8207450", "c4bf9580-dac9-4229-b480-7523833dcaca", "4fb60372-f0b1-41e2-9012-05426bc1e0f0"), _
ProgId("RenveTia10.selPolygon")> _
Public NotInheritable Class selPolygon
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These must equal the three ComClass arguments in the same order; changing only one of them
    ''' splits the COM identity of the command.
    ''' </summary>
    Public Const ClassId As String = "5db5ba64-790f-48dd-88fc-ac33b8207450"
    Public Const InterfaceId As String = "c4bf9580-dac9-4229-b480-7523833dcaca"
    Public Const EventsId As String = "4fb60372-f0b1-41e2-9012-05426bc1e0f0"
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
        ' Doubled braces become literal braces, so the GUID 5db5ba64-790f-48dd-88fc-ac33b8207450
        ' gives HKEY_CLASSES_ROOT\CLSID\{5db5ba64-790f-48dd-88fc-ac33b8207450}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' MxCommands is the ArcMap category for commands, so the command appears in ArcMap's
        ' command list.
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
    ''' <summary>
    ''' No MyBase.New() is written; Visual Basic still calls the base parameterless constructor
    ''' first. The category string uses the same codes as in selPolyline and smootBezier, so all
    ''' three land in one category, and its Name string matches the one selPolyline sets.
    ''' </summary>
    Public Sub New()

        MyBase.m_category = CStr(Chr(82) & Chr(47) & Chr(192) & Chr(224) & Chr(84) & Chr(173) & Chr(167) & Chr(243) & Chr(107) & Chr(16) & Chr(244) & Chr(17) & Chr(26) & Chr(78) & Chr(192) & Chr(26) & Chr(177) & Chr(8) & Chr(0) & Chr(9) & Chr(231) & Chr(83) & Chr(52))
        MyBase.m_caption = CStr(Chr(144) & Chr(186) & Chr(179) & Chr(226) & Chr(44) & Chr(249) & Chr(129) & Chr(248) & Chr(241) & Chr(211) & Chr(200) & Chr(202) & Chr(130) & Chr(68) & Chr(185) & Chr(228) & Chr(248) & Chr(207) & Chr(136) & Chr(69) & Chr(156) & Chr(119) & Chr(108) & Chr(109))
        MyBase.m_message = CStr(Chr(92) & Chr(138) & Chr(85) & Chr(100) & Chr(52) & Chr(191) & Chr(204) & Chr(40) & Chr(74) & Chr(215) & Chr(172) & Chr(6) & Chr(121) & Chr(212) & Chr(104) & Chr(141) & Chr(202) & Chr(242) & Chr(17) & Chr(88) & Chr(21) & Chr(170) & Chr(52) & Chr(52))
        MyBase.m_toolTip = CStr(Chr(92) & Chr(138) & Chr(85) & Chr(100) & Chr(52) & Chr(191) & Chr(204) & Chr(40) & Chr(74) & Chr(215) & Chr(172) & Chr(6) & Chr(121) & Chr(212) & Chr(104) & Chr(141) & Chr(202) & Chr(242) & Chr(17) & Chr(88) & Chr(21) & Chr(170) & Chr(52) & Chr(52))
        MyBase.m_name = CStr(Chr(136) & Chr(47) & Chr(192) & Chr(224) & Chr(84) & Chr(202) & Chr(212) & Chr(113) & Chr(64) & Chr(83) & Chr(134) & Chr(49) & Chr(81) & Chr(87) & Chr(25) & Chr(18) & Chr(165) & Chr(27))
        m_checked = False
        m_bitmap = ImageResources.select_by_polygon
    End Sub

    ''' <summary>
    ''' With a Nothing hook the method returns without touching m_enabled or MapSession, so the
    ''' command keeps its prior enabled state.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then
            Exit Sub
        End If
        If TypeOf hook Is IMxApplication Then
            ' OnClick takes the application from here, so the command only acts after an OnCreate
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
        Dim pUID_f_Ermitteln_Draw As IUID
        Dim pUID_f_Ermitteln As IUID

        Dim otherEditorUID As IUID
        Dim newEditorUID As IUID

        Try
            ' lCount stays 1 throughout this method, so every error message ends in 1.
            lCount = 1
            pApp1 = CType(MapSession.MxApplication, IApplication)
            pDoc1 = pApp1.Document

            ' The toolbar is looked up by name; if the document has no bar named "EvdaTo", the
            ' click does nothing.
            pGO_Bar = pDoc1.CommandBars.Find("EvdaTo")

            If pGO_Bar Is Nothing Then
                Exit Sub
            End If

            pUID_f_All_Bar = New UID
            ' UID.Value takes a ProgID string here; each value must match the ProgID under which
            ' the target class is registered, or Find and Add will not locate it.
            pUID_f_All_Bar.Value = "EvdaTo.SketchMenu"
            '
            pUID_f_Ermitteln_Draw = New UID
            pUID_f_Ermitteln_Draw.Value = "EvdaTo.selPolygon"
            '
            pUID_f_Ermitteln = New UID
            pUID_f_Ermitteln.Value = "EvdaTo.selPolyline"
            '
            otherEditorUID = New UID
            otherEditorUID.Value = ""
            '
            newEditorUID = New UID
            newEditorUID.Value = "EvdaTo.excludePolygon"

            ' Without the sketch menu there is no insertion point, so the method leaves before
            ' deleting anything and the bar stays as it was.
            If pGO_Bar.Find(pUID_f_All_Bar, False) Is Nothing Then Exit Sub

            ' *******************
            ' altes entfernen
            ' Toolbar entfernu
            pFound = pGO_Bar.Find(pUID_f_Ermitteln_Draw, False)
            ' Find with False searches only the bar's own top-level items. This deletes the button
            ' of this very command, so after a click it is gone from the bar.
            If (Not (pFound Is Nothing)) Then pFound.Delete()

            pFound = pGO_Bar.Find(pUID_f_Ermitteln, False)
            ' The selPolyline button is removed as well, so a click on either command leaves
            ' neither button on the bar.
            If (Not (pFound Is Nothing)) Then pFound.Delete()

            pFound = pGO_Bar.Find(otherEditorUID, False)
            If (Not (pFound Is Nothing)) Then pFound.Delete()

            ' *********************
            pFound = pGO_Bar.Find(newEditorUID, False)
            ' Removing any earlier excludePolygon entry keeps repeated clicks from stacking copies
            ' of it.
            If (Not (pFound Is Nothing)) Then pFound.Delete()

            ' Redraws the bar after the deletions, before the new entry is placed.
            CType(pGO_Bar, ICommandItem).Refresh()
            '
            ' end altes entfernen
            ' *****************

            pSketchBar = TryCast(pGO_Bar.Find(pUID_f_All_Bar, False), ICommandBar)

            ' The index is read after the deletions so it reflects the menu's current slot.
            ' Example: with the menu at index 3 and two deleted buttons before it, it now sits at
            ' 1; Add at 1 puts the new tool there and the menu moves to 2.
            pItemFinish = pGO_Bar.Find(pUID_f_All_Bar, False)
            ' The sketch menu was confirmed present before the removals, so its index can be
            ' read here.
            pGO_Pos = pItemFinish.Index

            pGO_Bar.Add(newEditorUID, pGO_Pos)

            pFound = pGO_Bar.Find(newEditorUID, False)
            ' If Add placed nothing, for example because the ProgID is not registered, the method
            ' stops before setting a current tool.
            If (pFound Is Nothing) Then Exit Sub
            ' Group = True makes the item start a new group, drawn with a separator before it.
            pFound.Group = True

            ' Makes the inserted item the active ArcMap tool, so the next map interaction goes to
            ' it.
            pApp1.CurrentTool = pFound
            CType(pGO_Bar, ICommandItem).Refresh()


        Catch ex As Exception
            ' Err.Description is filled from the caught exception; the empty string adds nothing,
            ' so the text and the counter run together, ending in "1".
            Dim dummy As MsgBoxResult = MsgBox(Err.Description & "" & lCount)
        End Try


    End Sub

End Class
End Namespace
