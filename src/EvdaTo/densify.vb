' Reconfigures an existing ArcMap command bar on click. It finds the bar by a resource-string
' name, confirms that an anchor item is on it, and removes up to six known items. It then inserts
' the pUIDST item at the anchor's position, marks it as the start of a group and makes it the
' application's current tool. OnCreate only records the ArcMap application in MapSession, which
' OnClick reads back. A stage counter, idx, is appended to any error message so a failure can be
' placed before or after the anchor check.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports Support

Namespace EvdaTo
<ComClass(densify.ClassId, densify.InterfaceId, densify.EventsId), ProgId("RenveTia10.densify")> _
Public NotInheritable Class densify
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
    ''' These are the values the ComClass attribute above reads by name.
    ''' </summary>
    Public Const ClassId = "c4e301f8-3172-4503-9056-8ae5d1a1fd2f"
    Public Const InterfaceId = "491fd013-1b63-45d0-af49-5000c1215312"
    Public Const EventsId = "0f6278c9-5a88-426c-8bd4-3221981ae82e"

    Public Sub New()
        m_category = ResourceStrings.GetString(71)    'localize text
        m_caption = ResourceStrings.GetString(12344)
        m_message = ResourceStrings.GetString(16004)
        m_toolTip = ResourceStrings.GetString(16004)
        m_name = ResourceStrings.GetString(16027)  'unique id, non-localizable
        m_checked = False
        m_bitmap = ImageResources.densify7
    End Sub

    ''' <summary>
    ''' When hook is Nothing, m_enabled keeps its default. Only an ArcMap hook is stored in
    ''' MapSession, which OnClick reads later.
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

            ' idx stays 1 through the bar lookup, the UID setup and the anchor check, and becomes
            ' 2 once removal starts, so an error reported with 1 means it happened before any item
            ' was deleted.
            idx = 1
            pApp = MapSession.MxApplication
            pDoc = pApp.Document
            ' Only a bar found under this name is changed; if none exists the command returns
            ' silently.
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

            ' Without the anchor the method returns before deleting anything, so the bar is left
            ' exactly as it was.
            If pCmdBar.Find(pUIDSetAttValues, False) Is Nothing Then Exit Sub
            idx = 2
            pCmdItem = pCmdBar.Find(pUIDSetFieldToFC, False)
            If Not pCmdItem Is Nothing Then
                pCmdItem.Delete()
            End If
            ' The item about to be inserted is deleted as well, so it is removed from wherever it
            ' sat before being placed at the anchor's position.
            pCmdItem = pCmdBar.Find(pUIDST, False)
            If Not pCmdItem Is Nothing Then
                pCmdItem.Delete()
            End If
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

            ' The bar is redrawn once all deletions are done, before the anchor's index is taken.
            pCmdBar.Refresh()

            Dim pCmdBar4 As ICommandBar = TryCast(pCmdBar.Find(pUIDSetAttValues, False), ICommandBar)
            Dim pCmdItem4 As ICommandItem
            pCmdItem4 = pCmdBar.Find(pUIDSetAttValues, False)
            ' The anchor index is read after the deletions, so it matches the shortened bar. The
            ' anchor item was confirmed present before the deletions.
            iComb = pCmdItem4.Index

            ' Add a new toolbar item
            pCmdBarItem4 = pCmdBar.Add(pUIDST, iComb)
            ' The item is looked up again by UID instead of using Add's return value; if it is not
            ' found, the command stops before the current tool is changed.
            pCmdItem = pCmdBar.Find(pUIDST, False)
            If pCmdItem Is Nothing Then Exit Sub
            ' Group = True makes the inserted item begin a group on the bar.
            pCmdItem.Group = True

            ' Making it the current tool activates the inserted item at once.
            pApp.CurrentTool = pCmdItem
            pCmdBar.Refresh()

        Catch ex As Exception
            ' The message is the error description, a resource text and the stage number; for
            ' example, an exception inside one of the Delete calls produces a message ending in 2.
            Dim msg As MsgBoxResult = MsgBox(Err.Description + ResourceStrings.GetString(15997) & CStr(idx))
        End Try
    End Sub

End Class
End Namespace
