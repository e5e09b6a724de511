' Rearranges an existing ArcMap command bar when clicked, in the same way as densify but inserting
' the pUIDRender item instead of pUIDST. After confirming the anchor item, it deletes the same six
' known items, so clicking either command swaps which of the two sits at the anchor's position.
' The inserted item becomes the start of a group and the application's current tool. OnCreate
' stores the ArcMap hook in MapSession for OnClick to read. The counter idx is reported in any
' error message to show whether the failure came before or after the anchor check.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports Support

Namespace EvdaTo
<ComClass(densifyAngle.ClassId, densifyAngle.InterfaceId, densifyAngle.EventsId), ProgId("RenveTia10.densifyAngle")> _
Public NotInheritable Class densifyAngle
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#End Region

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(sKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(sKey)
    End Sub

#End Region


    ''' <summary>
    ''' The ComClass attribute on the class reads these three GUIDs by name.
    ''' </summary>
    Public Const ClassId = "c5e29e8b-32d9-402f-8514-d6fb0444b9fd"
    Public Const InterfaceId = "9573adb6-795c-4ff8-8366-c89118ee6aa3"
    Public Const EventsId = "9ddf2852-dc57-4ef5-8ee0-55e247327c08"

    Public Sub New()
        MyBase.New()

        m_category = ResourceStrings.GetString(71)    'localize text
        m_caption = ResourceStrings.GetString(16042)
        m_message = ResourceStrings.GetString(16004)
        m_toolTip = ResourceStrings.GetString(16004)
        m_name = ResourceStrings.GetString(16075)   'unique id, non-localizable
        m_checked = False
        m_bitmap = ImageResources.densify_angle7
    End Sub

    ''' <summary>
    ''' When hook is Nothing, m_enabled is left at its default. Only an ArcMap hook is stored in
    ''' the shared MapSession.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then Return

        If TypeOf hook Is IMxApplication Then
            MapSession.MxApplication = hook
            m_enabled = True
        Else
            m_enabled = False
        End If
    End Sub

    Public Overrides Sub OnClick()

        Dim idx As Long
        Dim iComb As Long
        Dim pCmdBarItem4 As ICommandItem
        Dim uid As New UIDClass
        Dim pCmdBar As ICommandBar
        Dim pCmdItem As ICommandItem
        Dim pDoc As IDocument
        Dim pApp As IApplication

        Try

            ' idx is 1 until the anchor has been confirmed; from then on it is 2, so the number
            ' shown in an error message tells whether any deletion could have run.
            idx = 1
            pApp = MapSession.MxApplication
            pDoc = pApp.Document
            ' If no bar has this name, nothing is changed and no message is shown.
            pCmdBar = pDoc.CommandBars.Find(ResourceStrings.GetString(15601), False, False)
            If pCmdBar Is Nothing Then Exit Sub

            Dim pUIDSetAttValues As New UIDClass
            pUIDSetAttValues.Value = ResourceStrings.GetString(15632)

            Dim pUIDSetFieldToFC As New UIDClass
            pUIDSetFieldToFC.Value = ResourceStrings.GetString(15673)

            Dim pUIDST As New UIDClass
            pUIDST.Value = ResourceStrings.GetString(15724)

            Dim pUIDRender As New UIDClass
            pUIDRender.Value = ResourceStrings.GetString(15769)

            Dim pUIDSplitPoints As New UIDClass
            pUIDSplitPoints.Value = ResourceStrings.GetString(15828)

            Dim pUIDMef As New UIDClass
            pUIDMef.Value = ResourceStrings.GetString(15883)
            Dim pUIDAddCogoFields As New UIDClass
            pUIDAddCogoFields.Value = ResourceStrings.GetString(15940)

            ' A missing anchor ends the method before any deletion, leaving the bar untouched.
            If pCmdBar.Find(pUIDSetAttValues, False) Is Nothing Then Exit Sub
            idx = 2
            pCmdItem = pCmdBar.Find(pUIDSetFieldToFC, False)
            If Not pCmdItem Is Nothing Then
                pCmdItem.Delete()
            End If
            pCmdItem = pCmdBar.Find(pUIDST, False)
            If Not pCmdItem Is Nothing Then
                pCmdItem.Delete()
            End If
            ' The item that is reinserted below is removed here too, so it ends up only at the
            ' anchor's position rather than wherever it was before.
            pCmdItem = pCmdBar.Find(pUIDRender, False)
            If Not pCmdItem Is Nothing Then
                pCmdItem.Delete()
            End If
            pCmdItem = pCmdBar.Find(pUIDSplitPoints, False)
            If Not pCmdItem Is Nothing Then
                pCmdItem.Delete()
            End If
            pCmdItem = pCmdBar.Find(pUIDMef, False)
            If Not pCmdItem Is Nothing Then
                pCmdItem.Delete()
            End If
            pCmdItem = pCmdBar.Find(pUIDAddCogoFields, False)
            If Not pCmdItem Is Nothing Then
                pCmdItem.Delete()
            End If

            ' The redraw happens after every removal and before the anchor's index is read.
            pCmdBar.Refresh()

            Dim pCmdBar4 As ICommandBar = TryCast(pCmdBar.Find(pUIDSetAttValues, False), ICommandBar)
            Dim pCmdItem4 As ICommandItem
            pCmdItem4 = pCmdBar.Find(pUIDSetAttValues, False)
            ' The anchor index is taken after the deletions. The anchor was confirmed present
            ' before them.
            iComb = pCmdItem4.Index

            ' Add a new toolbar item
            pCmdBarItem4 = pCmdBar.Add(pUIDRender, iComb)
            ' Add's return value is not used; the item is found again by UID, and if it is absent
            ' the current tool is left unchanged.
            pCmdItem = pCmdBar.Find(pUIDRender, False)
            If pCmdItem Is Nothing Then Exit Sub
            ' Setting Group marks the inserted item as the start of a group on the bar.
            pCmdItem.Group = True

            ' The inserted item is activated immediately by making it the current tool.
            pApp.CurrentTool = pCmdItem
            pCmdBar.Refresh()

        Catch ex As Exception
            ' The error description, a resource text and the stage number are joined; an exception
            ' raised by pCmdBar.Add, for example, is reported with 2.
            Dim msg As MsgBoxResult = MsgBox(Err.Description + ResourceStrings.GetString(15997) & CStr(idx))
        End Try

    End Sub

End Class
End Namespace
