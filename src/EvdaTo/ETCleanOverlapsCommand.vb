' Provides an ArcMap button that runs the shared GenFunRunner's polygon-intersection routine on
' the current edit layer without a rectangle. OnCreate stores the application hook and the editor
' and subscribes to editor start and stop events that set the flag returned by Enabled. OnClick
' therefore depends on OnCreate having run with an IMxApplication hook. OnClick wraps the routine
' in one edit operation, redraws the changed area, refreshes the attribute table, and aborts the
' operation if anything throws.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms


Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem

Imports GenFunRuntime
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports Support

Namespace EvdaTo
    ''' <summary>
    ''' Has its own GUIDs and ProgId, so it registers alongside the rectangle tool even though both
    ''' use the caption from resource 11508.
    ''' </summary>
    <ComClass(ETCleanOverlapsCommand.ClassId, ETCleanOverlapsCommand.InterfaceId, ETCleanOverlapsCommand.EventsId), _
    ProgId("RenveTia10.ETCleanOverlapsCommand")> _
    Public NotInheritable Class ETCleanOverlapsCommand
        Inherits BaseCommand

#Region "COM GUIDs"
        Public Const ClassId As String = "36ad01aa-8f1b-4018-b783-1c7fae613643"
        Public Const InterfaceId As String = "4b67a153-38ee-4e48-8301-efa6ad51f70b"
        Public Const EventsId As String = "1b620839-78ad-486f-9533-8ab3b5c16ce8"
#End Region

#Region "COM Registration Function(s)"
        <ComRegisterFunction(), ComVisible(False)> _
        Public Shared Sub RegisterFunction(ByVal registerType As Type)
            ArcGISCategoryRegistration(registerType)
        End Sub

        <ComVisible(False), ComUnregisterFunction()> _
        Public Shared Sub UnregisterFunction(ByVal registerType As Type)
            ArcGISCategoryUnregistration(registerType)
        End Sub

#Region "ArcGIS Component Category Registrar generated code"
        ''' <summary>
        ''' The key is the resource 1 format string filled with this class's GUID, and
        ''' unregistration must rebuild the identical key.
        ''' </summary>
        Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
            Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
            MxCommands.Register(regKey)
        End Sub

        Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
            Dim regKey As String = String.Format(ResourceStrings.GetString(1), registerType.GUID)
            MxCommands.Unregister(regKey)
        End Sub
#End Region
#End Region

#Region "Class Members"
        ''' <summary>
        ''' Set in OnCreate and read by OnClick for the edit layers, the display and the edit
        ''' operation.
        ''' </summary>
        Private pEditor As IEditor
        Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
        Private m_IsEnabled As Boolean
#End Region

        ''' <summary>
        ''' Unlike the tool, no bitmap or cursor is loaded, so nothing here needs a Try.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            m_category = ResourceStrings.GetString(71)
            m_caption = ResourceStrings.GetString(11508)
            m_message = ResourceStrings.GetString(11537)
            m_toolTip = ResourceStrings.GetString(11537)
            m_name = ResourceStrings.GetString(11612)
            m_helpID = 109
            m_helpFile = MapSession.HelpFilePath
        End Sub

        ''' <summary>
        ''' Only an IMxApplication hook is stored and wires the editor events, another hook disables
        ''' the button, and Nothing changes nothing.
        ''' </summary>
        Public Overrides Sub OnCreate(ByVal hook As Object)
            Try
                If Not hook Is Nothing Then
                    If TypeOf hook Is IMxApplication Then
                        MapSession.MxApplication = CType(hook, IMxApplication)
                        pEditor = EditorAccess.ETGetMyEditor()
                        m_pEditorEvents = CType(pEditor, ESRI.ArcGIS.Editor.Editor)
                        m_enabled = m_IsEnabled
                    Else
                        m_enabled = False
                    End If
                End If
            Catch ex As Exception
                Dim Reply As MsgBoxResult
                Reply = MsgBox(Err.Description, MsgBoxStyle.OkOnly, ResourceStrings.GetString(71))
            End Try
        End Sub

        Public Overrides ReadOnly Property Enabled() As Boolean
            Get
                Return m_IsEnabled
            End Get
        End Property

        ''' <summary>
        ''' When editing starts, the button is enabled according to GeoHelper.CheckLicense for the
        ''' resource 2053 name, and an error disables it.
        ''' </summary>
        Private Sub CheckIfEditingStarted() Handles m_pEditorEvents.OnStartEditing
            Try
                m_IsEnabled = GeoHelper.CheckLicense(ResourceStrings.GetString(2053))
            Catch ex As Exception
                m_IsEnabled = False
                Dim Reply As MsgBoxResult
                Reply = MsgBox(ResourceStrings.GetString(339) + CStr(Err.Number) + ResourceStrings.GetString(352) + Err.Description + ResourceStrings.GetString(357) + Err.Source + ResourceStrings.GetString(4546), MsgBoxStyle.OkOnly)
            End Try
        End Sub
        ''' <summary>
        ''' When editing stops, the registry reader is used instead of the license check, so the
        ''' flag can differ from the one set at start, and an error leaves it unchanged.
        ''' </summary>
        Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
            Try
                m_IsEnabled = GeoHelper.ETGetRegistryKey(ResourceStrings.GetString(2053), False, False)
            Catch ex As Exception
                Dim Reply As MsgBoxResult
                Reply = MsgBox(ResourceStrings.GetString(339) + CStr(Err.Number) + ResourceStrings.GetString(352) + Err.Description + ResourceStrings.GetString(357) + Err.Source + ResourceStrings.GetString(4629), MsgBoxStyle.OkOnly)
            End Try

        End Sub


        ''' <summary>
        ''' The count starts at 0 and no envelope is passed, whereas the tool passes a positive
        ''' count and a rectangle.
        ''' </summary>
        Public Overrides Sub OnClick()
            Dim blnOK As Boolean
            Dim blnOpOpen As Boolean = False
            Dim pEditLayers As IEditLayers = Nothing

            Dim pApp As IApplication
            Dim mxDoc As IMxDocument = Nothing
            Dim pMap As IMap = Nothing
            Dim pEnv As IEnvelope
            Dim pInvalidArea As IInvalidArea
            Dim pMouseCursor As IMouseCursor
            Dim pCurrLayer As IFeatureLayer
            Dim pFeatCls As IFeatureClass
            Dim pGeoDS As IGeoDataset
            Dim pSPRef As ISpatialReference
            Try
                If MapSession.GenFunRunner Is Nothing Then
                    MapSession.GenFunRunner = New TGTEGenFunRunClass
                End If
                pApp = CType(MapSession.MxApplication, IApplication)
                mxDoc = CType(pApp.Document, IMxDocument)
                pMap = mxDoc.FocusMap
                ' A missing editor from OnCreate or a missing current edit layer makes these lines
                ' throw, and the Catch reports it.
                pEditLayers = CType(pEditor, IEditLayers)

                pCurrLayer = pEditLayers.CurrentLayer
                pFeatCls = pCurrLayer.FeatureClass
                pGeoDS = CType(pFeatCls, IGeoDataset)

                pSPRef = pGeoDS.SpatialReference
                Dim iSelCount As Integer = 0

                pInvalidArea = New InvalidArea
                pInvalidArea.Display = pEditor.Display
                pMouseCursor = New MouseCursor
                pMouseCursor.SetCursor(2)

                ' The flag makes the Catch abort only an operation that this click actually
                ' started.
                pEditor.StartOperation()
                blnOpOpen = True

                ' The result is not checked, so the area is redrawn and the operation committed
                ' under the resource 11475 name whatever it returns.
                blnOK = MapSession.GenFunRunner.ET_IntersectSelectedPolygons(pCurrLayer, iSelCount, pInvalidArea, Nothing, MapSession.MxApplication)

                pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)
                pEditor.StopOperation(ResourceStrings.GetString(11475))
                blnOpOpen = False

                TableRefresher.ET_RefreshTable(pCurrLayer)

            Catch ex As Exception
                MsgBox(ResourceStrings.GetString(339) + CStr(Err.Number) + ResourceStrings.GetString(352) + Err.Description + ResourceStrings.GetString(357) + Err.Source + ResourceStrings.GetString(5339))
                If blnOpOpen Then pEditor.AbortOperation()

            Finally
                ' Releases the document, map and edit-layers references through MapHelpers and
                ' only clears the rest.
                MapHelpers.ETReleaseObject(mxDoc)
                MapHelpers.ETReleaseObject(pMap)
                MapHelpers.ETReleaseObject(pEditLayers)
                pCurrLayer = Nothing
                pInvalidArea = Nothing
                pMouseCursor = Nothing
                pFeatCls = Nothing
                pGeoDS = Nothing
                pSPRef = Nothing
                pEnv = Nothing

            End Try

        End Sub


    End Class
End Namespace
