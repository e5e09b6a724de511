' Keeps a Windows combo box, embedded in an ArcMap toolbar, filled with the layer names of the
' focus map. When ArcMap creates the tool, OnCreate stores the application in MapSession, captures
' the document and focus map, subscribes to the document's NewDocument event and the map's
' ItemAdded event, then fills the combo once. Both subscribed handlers refresh the shared
' MapSession.Session through GeoHelper.FillLayerList before refilling the combo from the stored
' map. hWnd gives ArcMap the session's LayerCombo window to embed.
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports Support
Namespace EvdaTo
<ComClass(ETGRLayerCombo.ClassId, ETGRLayerCombo.InterfaceId, ETGRLayerCombo.EventsId), ProgId("RenveTia10.ETGRLayerCombo")> _
Partial Public NotInheritable Class ETGRLayerCombo
    Inherits BaseTool
    Implements ESRI.ArcGIS.SystemUI.IToolControl '--> handles hwnd
#Region "Class Constants"
    ' These  constants provide the app-specific COM identity 
    ' for this class and its COM interfaces. 
    ' If you change them, existing clients will no longer be 
    ' able to access the class.
    Public Const ClassId As String = "d9d51854-9612-466a-bb81-bc0da08e2a48"
    Public Const InterfaceId As String = "abc11bba-72d2-41f5-b908-79c90847ec52"
    Public Const EventsId As String = "0488f930-868e-4ff0-a963-551e3a407342"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ET_RegAsMxCmd(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ET_UnregAsMxCmd(registerType)
    End Sub

    ''' <summary>
    ''' Formats the type's GUID through the format string atr(1) and adds the result to the
    ''' MxCommands component category, which lists the class among ArcMap commands; ET_UnregAsMxCmd
    ''' removes the same entry.
    ''' </summary>
    Private Shared Sub ET_RegAsMxCmd(ByVal t As Type)
        ' Required for ArcGIS Component Category Registrar support
        Dim sGuid As String = String.Format(ResourceStrings.atr(1), t.GUID)
        MxCommands.Register(sGuid)
    End Sub

    Private Shared Sub ET_UnregAsMxCmd(ByVal t As Type)
        ' Required for ArcGIS Component Category Registrar support
        Dim sGuid As String = String.Format(ResourceStrings.atr(1), t.GUID)
        MxCommands.Unregister(sGuid)
    End Sub
#End Region

    ''' <summary>
    ''' Held as fields so the event sources stay referenced for as long as the handlers added in
    ''' OnCreate are attached.
    ''' </summary>
    Private m_DocumentEvents As IDocumentEvents_Event
    Private m_ActiveViewEvents As IActiveViewEvents_Event
    Private m_pDocument As ESRI.ArcGIS.ArcMapUI.IMxDocument ' IDocument -->NON car pas accès à tous les événements
    ''' <summary>
    ''' Focus map captured once by GTextCommand_InitLayers; every combo refill reads its layers from
    ''' this reference.
    ''' </summary>
    Private m_map As IMap

    ''' <summary>
    ''' Message and tooltip share one resource string; help opens topic 1056 in the session's help
    ''' file.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_category = ResourceStrings.atr(71)
        m_caption = ResourceStrings.atr(9625)
        m_message = ResourceStrings.atr(9664)
        m_toolTip = ResourceStrings.atr(9664)
        m_name = ResourceStrings.atr(9765)
        m_helpID = 1056
        m_helpFile = MapSession.HelpFilePath

    End Sub

    ''' <summary>
    ''' A hook that is not an IMxApplication sets m_enabled to False, and a Nothing hook leaves
    ''' everything unset. Errors are shown in a message box titled with atr(9361) instead of
    ''' reaching ArcMap.
    ''' </summary>
    Public Overloads Overrides Sub [OnCreate](ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = CType(hook, IMxApplication)

                    ' Must run first: it sets m_pDocument and m_map, which the session assignment,
                    ' both event casts and the first fill read.
                    GTextCommand_InitLayers()
                    MapSession.Session.MapDocument = m_pDocument
                    m_DocumentEvents = CType(m_pDocument, IDocumentEvents_Event)
                    AddHandler m_DocumentEvents.NewDocument, AddressOf GTextCommand_NewDocument
                    ' ItemAdded fires when an item such as a layer is added to the map; the
                    ' parameterless handler is accepted through VB's relaxed delegate conversion.
                    m_ActiveViewEvents = CType(m_map, IActiveViewEvents_Event)
                    AddHandler m_ActiveViewEvents.ItemAdded, AddressOf GTextCommand_FullExtentUpdated
                    GTextCommand_RemplirCombo()
                    MapSession.Session.Application = CType(hook, IApplication)
                Else
                    m_enabled = False
                End If
            End If
        Catch ex As Exception
            MsgBox(Err.Description, , ResourceStrings.atr(9361))
        End Try

    End Sub

    ''' <summary>
    ''' ArcMap embeds whatever window this returns. Only LayerCombo's handle is returned; the first read's
    ''' value is replaced.
    ''' </summary>
    Public ReadOnly Property hWnd() As Integer Implements ESRI.ArcGIS.SystemUI.IToolControl.hWnd
        Get
            ' --> handles hwnd: a rajouter si ToolControl
            Dim mm As Integer
            mm = MapSession.Session.Handle.ToInt32
            mm = MapSession.Session.LayerCombo.Handle.ToInt32
            Return mm

        End Get
    End Property

    ''' <summary>
    ''' Only a plain toolbar accepts the control; for any other bar type the function keeps its
    ''' default False, so ArcMap refuses the drop.
    ''' </summary>
    Public Function OnDrop(ByVal barType As ESRI.ArcGIS.SystemUI.esriCmdBarType) As Boolean Implements ESRI.ArcGIS.SystemUI.IToolControl.OnDrop
        If barType = esriCmdBarType.esriCmdBarTypeToolbar Then
            OnDrop = True
        End If
    End Function

    Public Sub OnFocus(ByVal complete As ESRI.ArcGIS.SystemUI.ICompletionNotify) Implements ESRI.ArcGIS.SystemUI.IToolControl.OnFocus

    End Sub


    ''' <summary>
    ''' Reports the tool as enabled in every state, whatever OnCreate stored in m_enabled.
    ''' </summary>
    Public Overrides ReadOnly Property [Enabled]() As Boolean
        Get
            Enabled = True
        End Get
    End Property

    ''' <summary>
    ''' Refreshes the session's layer list without touching the combo; only an exception, not a
    ''' False result, leads to a message.
    ''' </summary>
    Private Sub GTextCommand_OldLayerID()
        Try
            Dim ReturnA As Boolean
            ReturnA = GeoHelper.FillLayerList(MapSession.Session)

        Catch ex As Exception
            Dim mSG As MsgBoxResult
            mSG = MsgBox(Err.Description + ResourceStrings.atr(9408))
        End Try
    End Sub

    Private Sub GTextCommand_ActiveViewRefreshed(ByVal sender As Object)

        Try
            Dim Returna As Boolean
            Returna = GeoHelper.FillLayerList(MapSession.Session)

        Catch ex As Exception
            Dim mSG As MsgBoxResult
            mSG = MsgBox(Err.Description + ResourceStrings.atr(9467))
        End Try

    End Sub
    Private Sub GTextCommand_AreaOfInterestChanged(ByVal sender As Object)
        Try
            Dim Returna As Boolean
            Returna = GeoHelper.FillLayerList(MapSession.Session)

        Catch ex As Exception
            MsgBox(Err.Description + ResourceStrings.atr(9514))
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the refresh and area-of-interest handlers, this one also refills the combo after
    ''' calling FillLayerList.
    ''' </summary>
    Private Sub GTextCommand_FullExtentUpdated()
        Try

            Dim Returna As Boolean
            Returna = GeoHelper.FillLayerList(MapSession.Session)
            ' Refilling after FillLayerList makes the combo match the map as it stands when the
            ' event fires, including the newly added item.
            GTextCommand_RemplirCombo()
        Catch ex As Exception
            Dim mSG As MsgBoxResult
            mSG = MsgBox(Err.Description + ResourceStrings.atr(9565))
        End Try

    End Sub

    ''' <summary>
    ''' Handles NewDocument with the same refresh-and-refill sequence, reporting errors with its own
    ''' trailing message atr(9594).
    ''' </summary>
    Private Sub GTextCommand_NewDocument()
        Try

            Dim Returna As Boolean
            Returna = GeoHelper.FillLayerList(MapSession.Session)
            GTextCommand_RemplirCombo()
        Catch ex As Exception
            Dim mSG As MsgBoxResult
            mSG = MsgBox(Err.Description + ResourceStrings.atr(9594))
        End Try

    End Sub


    Public Overrides Sub [OnClick]()


    End Sub

    ''' <summary>
    ''' F2 passes the help keyword atr(6015) to MapSession.ET_ShowHelp; any error there is swallowed
    ''' so a key press never raises an exception to ArcMap. Other keys do nothing.
    ''' </summary>
    Public Overrides Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Try
            If keyCode = Keys.F2 Then
                Dim mot As String
                mot = ResourceStrings.atr(6015)
                MapSession.ET_ShowHelp(0, mot)
                Exit Sub
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)

    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

    ''' <summary>
    ''' Takes the application's document and its focus map, whose layers the combo lists.
    ''' </summary>
    Private Sub GTextCommand_InitLayers()
        Dim pApp As IApplication = MapSession.MxApplication
        m_pDocument = CType(pApp.Document, IMxDocument)
        ' FocusMap is read once here, so later calls keep using this same map object.
        m_map = m_pDocument.FocusMap
    End Sub

    ''' <summary>
    ''' Fills the session's layer combo with the names of the map's layers, in map order.
    ''' </summary>
    Private Sub GTextCommand_RemplirCombo()
        ' Clearing first keeps repeated fills from duplicating names. For example, a map with
        ' Roads at index 0 and Parcels at index 1 yields those two items in that order; a map with
        ' no layers leaves the combo empty, since the loop runs from 0 to -1.
        MapSession.Session.LayerCombo.Items.Clear()
        For i As Integer = 0 To m_map.LayerCount - 1
            MapSession.Session.LayerCombo.Items.Add(m_map.Layer(i).Name)
        Next
    End Sub


End Class
End Namespace
