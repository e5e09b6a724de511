' Provides an ArcMap command that, when clicked, rearranges the "EvdaTo" toolbar around its sketch
' menu. It deletes earlier tool entries found by fixed ProgID strings, inserts the
' "EvdaTo.ETSelectByPolyline" entry at the sketch menu's position and makes it the current tool.
' OnCreate stores the ArcMap application in MapSession.MxApplication, and OnClick reads it from
' there, so OnCreate must run with an ArcMap hook first. Registration puts the class in the ArcMap
' commands category. Any exception in the click is caught and reported in a message box.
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
''' COM-visible ArcMap command that puts a tool in front of the sketch menu on the "EvdaTo"
''' toolbar and activates it. The Guid, ClassId and the first ComClass argument must stay equal.
''' </summary>
<ComClass("0024f68c-deff-405f-9ab4-ec1f56ca0479", "78bcc630-ed81-401b-bfdd-368c3c29170a", "bab4b26f-2f0d-4866-8f16-430e8e0266d6"), _
ProgId("RenveTia10.selPolyline")> _
Public NotInheritable Class selPolyline
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These must equal the three ComClass arguments in the same order; changing one alone splits
    ''' the COM identity of the command.
    ''' </summary>
    Public Const ClassId As String = "0024f68c-deff-405f-9ab4-ec1f56ca0479"
    Public Const InterfaceId As String = "78bcc630-ed81-401b-bfdd-368c3c29170a"
    Public Const EventsId As String = "bab4b26f-2f0d-4866-8f16-430e8e0266d6"
#End Region

    '
    ' Registration for ArcGIS Command Category
    '
    
#Region "ArcGIS Component Category Registration"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and receives the type being registered;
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
        ' Doubled braces become literal braces, so the GUID 0024f68c-deff-405f-9ab4-ec1f56ca0479
        ' yields HKEY_CLASSES_ROOT\CLSID\{0024f68c-deff-405f-9ab4-ec1f56ca0479}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' MxCommands is the ArcMap command category, so the command shows up in ArcMap's list of
        ' commands.
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Unregistration has to use the same key and category as registration to remove the entry.
        MxCommands.Unregister(regKey)
    End Sub

#End Region
    ''' <summary>
    ''' The category, message and tooltip strings use the same codes as in selPolygon, and so does
    ''' the Name string, so both commands report one name.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        MyBase.m_category = CStr(Chr(82) & Chr(47) & Chr(192) & Chr(224) & Chr(84) & Chr(173) & Chr(167) & Chr(243) & Chr(107) & Chr(16) & Chr(244) & Chr(17) & Chr(26) & Chr(78) & Chr(192) & Chr(26) & Chr(177) & Chr(8) & Chr(0) & Chr(9) & Chr(231) & Chr(83) & Chr(52))
        MyBase.m_caption = CStr(Chr(23) & Chr(133) & Chr(227) & Chr(219) & Chr(62) & Chr(62) & Chr(18) & Chr(86) & Chr(143) & Chr(91) & Chr(254) & Chr(89) & Chr(24) & Chr(66) & Chr(53) & Chr(38) & Chr(132) & Chr(185))
        MyBase.m_message = CStr(Chr(92) & Chr(138) & Chr(85) & Chr(100) & Chr(52) & Chr(191) & Chr(204) & Chr(40) & Chr(74) & Chr(215) & Chr(172) & Chr(6) & Chr(121) & Chr(212) & Chr(104) & Chr(141) & Chr(202) & Chr(242) & Chr(17) & Chr(88) & Chr(21) & Chr(170) & Chr(52) & Chr(52))
        MyBase.m_toolTip = CStr(Chr(92) & Chr(138) & Chr(85) & Chr(100) & Chr(52) & Chr(191) & Chr(204) & Chr(40) & Chr(74) & Chr(215) & Chr(172) & Chr(6) & Chr(121) & Chr(212) & Chr(104) & Chr(141) & Chr(202) & Chr(242) & Chr(17) & Chr(88) & Chr(21) & Chr(170) & Chr(52) & Chr(52))
        MyBase.m_name = CStr(Chr(136) & Chr(47) & Chr(192) & Chr(224) & Chr(84) & Chr(202) & Chr(212) & Chr(113) & Chr(64) & Chr(83) & Chr(134) & Chr(49) & Chr(81) & Chr(87) & Chr(25) & Chr(18) & Chr(165) & Chr(27))
        m_checked = False
        m_bitmap = ImageResources.select_by_line
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With a Nothing hook, neither m_enabled nor MapSession is changed.
        If Not hook Is Nothing Then

            ' Disable if it is not in ArcMap.
            If TypeOf hook Is IMxApplication Then
                ' OnClick takes the application from here, so the command acts only after an
                ' OnCreate that received an ArcMap hook.
                MapSession.MxApplication = CType(hook, IMxApplication)
                m_enabled = True
            Else
                m_enabled = False
            End If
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
            ' lCount never changes after this, so each error message ends in 1.
            lCount = 1
            pApp1 = CType(MapSession.MxApplication, IApplication)
            pDoc1 = pApp1.Document

            ' If the document has no toolbar named "EvdaTo", the click ends here without any
            ' change.
            pGO_Bar = pDoc1.CommandBars.Find("EvdaTo")

            If pGO_Bar Is Nothing Then
                Exit Sub
            End If

            pUID_f_All_Bar = New UID
            ' UID.Value takes a ProgID string; each must match the ProgID the target class is
            ' registered under, or Find and Add will not locate it.
            pUID_f_All_Bar.Value = "EvdaTo.SketchMenu"
            '
            pUID_f_Ermitteln_Draw = New UID
            pUID_f_Ermitteln_Draw.Value = "EvdaTo.selPolygon"
            '
            pUID_f_Ermitteln = New UID
            pUID_f_Ermitteln.Value = "EvdaTo.selPolyline"
            '
            otherEditorUID = New UID
            otherEditorUID.Value = "EvdaTo.ETSelectByPolyline"
            '
            newEditorUID = New UID
            newEditorUID.Value = "EvdaTo.excludePolygon"

            ' Without the sketch menu there is no insertion point, so the method leaves before
            ' anything is deleted.
            If pGO_Bar.Find(pUID_f_All_Bar, False) Is Nothing Then Exit Sub

            ' *******************
            ' altes entfernen
            ' Toolbar entfernu
            pFound = pGO_Bar.Find(pUID_f_Ermitteln_Draw, False)
            ' Find with False looks only at the bar's top-level items. The selPolygon button is
            ' removed here, and the next call removes this command's own button.
            If (Not (pFound Is Nothing)) Then pFound.Delete()

            pFound = pGO_Bar.Find(pUID_f_Ermitteln, False)
            If (Not (pFound Is Nothing)) Then pFound.Delete()

            pFound = pGO_Bar.Find(otherEditorUID, False)
            ' The ETSelectByPolyline entry is deleted even though it is re-added below; deleting
            ' first keeps repeated clicks from leaving two copies.
            If (Not (pFound Is Nothing)) Then pFound.Delete()

            ' *********************
            pFound = pGO_Bar.Find(newEditorUID, False)
            ' The entry that selPolygon inserts is removed, so only one of the two tools sits
            ' before the menu.
            If (Not (pFound Is Nothing)) Then pFound.Delete()

            CType(pGO_Bar, ICommandItem).Refresh()
            '
            ' end altes entfernen
            ' *****************

            pSketchBar = TryCast(pGO_Bar.Find(pUID_f_All_Bar, False), ICommandBar)

            ' The index is read after the deletions, so it is the menu's current slot. Example:
            ' menu at 4 with three deleted items before it ends up at 1; Add at 1 inserts the tool
            ' there and shifts the menu to 2.
            pItemFinish = pGO_Bar.Find(pUID_f_All_Bar, False)
            ' The sketch menu was confirmed present before the deletions, so its index can be
            ' read here.
            pGO_Pos = pItemFinish.Index

            pGO_Bar.Add(otherEditorUID, pGO_Pos)

            pFound = pGO_Bar.Find(otherEditorUID, False)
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
            ' Err.Description holds the caught exception's message; the empty string adds nothing,
            ' so the message and the counter appear joined, ending in "1".
            MsgBox(Err.Description & "" & lCount)
        End Try

    End Sub

End Class
End Namespace
