' An ArcMap editing command, registered in the MxCommands category, smooths the selected features
' of the current edit layer into Bezier curves. Whether it is enabled is held in m_bEnabled, which
' two editor event handlers recompute through GeoHelper.CheckEnabled. OnCreate must run first,
' because it binds the editor and subscribes those events. OnClick reads the selection, asks for a
' smoothness between 2 and 20 and saves it to settings. It then runs the smoothing inside a single
' editor operation that is aborted on failure, redraws the layer extent and refreshes the layer's
' table.
Imports System.Runtime.InteropServices
Imports Support

Namespace EvdaTo
<ComClass(ETSmoothBezierCommand.ClassId, ETSmoothBezierCommand.InterfaceId, ETSmoothBezierCommand.EventsId), ProgId("RenveTia10.ETSmoothBezierCommand")>  _
Public NotInheritable Class ETSmoothBezierCommand
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "3af5daea-9bf8-4cdb-afa3-ee9f856add38"
    Public Const InterfaceId As String = "2bd7ba43-dbbc-4e7a-97e1-2d29e34a2f6b"
    Public Const EventsId As String = "11679f3b-f41c-4750-89b0-8d9ddcce27a9"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM calls this when the assembly is registered. It delegates to CmdregisterFunction, which
    ''' adds the class to the ArcMap commands category.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        CmdregisterFunction(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        CmdunregisterFunction(registerType)
    End Sub

    Private Shared Sub CmdregisterFunction(ByVal o As Type)
        Dim sGUID As String
        ' The class GUID is inserted into a resource format string to build the key passed to
        ' Register. Unregistering builds it the same way, so both calls act on the same entry.
        sGUID = String.Format(ResourceStrings.GetString(1), o.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(sGUID)
    End Sub

    Private Shared Sub CmdunregisterFunction(ByVal o As Type)
        Dim sGUID As String
        sGUID = String.Format(ResourceStrings.GetString(1), o.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(sGUID)
    End Sub
#End Region

    ''' <summary>
    ''' Set once in OnCreate, then reused by every click for the edit layers, the display and the
    ''' edit operation.
    ''' </summary>
    Private m_pEditor As ESRI.ArcGIS.Editor.IEditor
    ''' <summary>
    ''' Declared WithEvents, so assigning the editor to it in OnCreate is what attaches the Handles
    ''' subs below. Until then no editor events arrive.
    ''' </summary>
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor


    ''' <summary>
    ''' Backs the Enabled property and is written only by the editor event handlers.
    ''' </summary>
    Private m_bEnabled As Boolean

    Public Sub New()
        MyBase.New()

        m_category = ResourceStrings.GetString(71) 'set the category
        m_caption = ResourceStrings.GetString(14901)
        m_message = ResourceStrings.GetString(14928)
        m_toolTip = ResourceStrings.GetString(14928)
        m_name = ResourceStrings.GetString(14200)
        m_helpID = 1011
        m_helpFile = MapSession.HelpFilePath
        m_checked = False
    End Sub

    ''' <summary>
    ''' State changes only when the hook is an IMxApplication; any other hook disables the command,
    ''' and a Nothing hook changes nothing. Errors show the current VB error description under the
    ''' category caption.
    ''' </summary>
    Public Overloads Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                    MapSession.MxApplication = hook
                    m_pEditor = EditorAccess.GetEditor()
                    m_pEditorEvents = m_pEditor
                    ' The handlers were attached only on the line above, so no event can have set
                    ' m_bEnabled yet, and the command starts disabled.
                    m_enabled = m_bEnabled
                Else : m_enabled = False
                End If
            End If
        Catch ex As Exception
            MsgBox(Err.Description, , ResourceStrings.GetString(71))
        End Try
    End Sub

    Public Overloads Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' This value changes when editing starts or the editor task changes, so it stays
            ' False until the first of these events.
            Return m_bEnabled
        End Get
    End Property

    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Try
            ' If CheckEnabled throws, the Catch forces the command off and reports the error
            ' number, description and source.
            m_bEnabled = GeoHelper.CheckEnabled(ResourceStrings.GetString(4537))
        Catch
            m_bEnabled = False
            MsgBox(ResourceStrings.GetString(339) & (Err.Number) & ResourceStrings.GetString(352) & (Err.Description) & ResourceStrings.GetString(357) & (Err.Source) & ResourceStrings.GetString(4546))
        End Try
    End Sub
    Private Sub m_pEditorEvents_OnCurrentTaskChanged() Handles m_pEditorEvents.OnCurrentTaskChanged
        Try
            ' On failure this handler keeps the previous enabled state, while m_pEditorEvents_OnStartEditing sets it
            ' to False.
            m_bEnabled = GeoHelper.CheckEnabled(ResourceStrings.GetString(4537))
        Catch
            MsgBox(ResourceStrings.GetString(339) & (Err.Number) & ResourceStrings.GetString(352) & (Err.Description) & ResourceStrings.GetString(357) & (Err.Source) & ResourceStrings.GetString(4629))
        End Try
    End Sub
    Public Overrides Sub OnClick()
        Dim plreturn As Boolean
        Dim lFeaCount As Integer
        Dim lAOIShapeDivide As Short

        Dim m_pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = Nothing
        Dim m_pMapCur As ESRI.ArcGIS.Carto.IMap = Nothing
        Dim m_pEditLayers As ESRI.ArcGIS.Editor.IEditLayers = Nothing
        Dim lFeaCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim m_MapExtent As ESRI.ArcGIS.Geometry.IEnvelope
        Dim pTopCurEdLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim theFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pTopCurEDlayerGeo As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pInvalidArea As ESRI.ArcGIS.Geodatabase.IInvalidArea
        Dim pC As ESRI.ArcGIS.Framework.IMouseCursor
        Dim bOperationOpen As Boolean = False
        Try
            ' The shared runner is created lazily on the first click and reused by every later
            ' click.
            If MapSession.GenFunRunner Is Nothing Then
                MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            End If

            Dim mApp As ESRI.ArcGIS.Framework.IApplication
            mApp = MapSession.MxApplication
            m_pMxDoc = mApp.Document
            m_pMapCur = m_pMxDoc.FocusMap
            Dim SpatRef As ESRI.ArcGIS.Geometry.ISpatialReference

            SpatRef = m_pMapCur.SpatialReference
            m_MapExtent = m_pMxDoc.ActiveView.Extent
            '
            'Get the edit layers
            m_pEditLayers = m_pEditor
            pTopCurEdLayer = m_pEditLayers.CurrentLayer
            ' If the editor has no current layer, this access throws and the Catch reports it. No
            ' operation has been opened yet, so nothing is aborted.
            theFC = pTopCurEdLayer.FeatureClass
            pTopCurEDlayerGeo = theFC
            Dim pTopCurEDlayerSpatRef As ESRI.ArcGIS.Geometry.ISpatialReference = pTopCurEDlayerGeo.SpatialReference

            '
            '_____________________________TEST  SELECTION_________________________________________
            lFeaCursor = GeoHelper.GetSelectedFeatures(lFeaCount, pTopCurEDlayerSpatRef, pTopCurEdLayer, ResourceStrings.GetString(287))
            ' A Nothing cursor stops the command before the prompt appears. Exit Sub still passes
            ' through the Finally block.
            If lFeaCursor         Is        Nothing        Then MsgBox(ResourceStrings.GetString(13671)): Exit Sub

            Dim myFrm As ComboPromptForm = New ComboPromptForm
            Dim StrReturn As String
            lAOIShapeDivide = SettingsAccessor.Settings.BezierSmoothness
            ' The saved smoothness is shown as the default. The 2 and 20 passed here match the
            ' range enforced below.
            StrReturn = myFrm.getModalResult(ResourceStrings.GetString(14816), lAOIShapeDivide, "", ResourceStrings.GetString(14829), ResourceStrings.GetString(14850), 2, 20, 0, 0, m_MapExtent)
            ' Only the text before the first resource-defined separator is used. A non-numeric
            ' reply stops the command before any edit is made.
            If IsNumeric(Split(StrReturn, ResourceStrings.GetString(14865))(0)) = True Then
                lAOIShapeDivide = Split(StrReturn, ResourceStrings.GetString(14865))(0)
            Else : MsgBox(ResourceStrings.GetString(12404)) : Exit Sub
            End If
            ' An out-of-range value is reset to 5 rather than clamped, so 1 or 30 both become 5,
            ' and that 5 is what gets saved.
            If lAOIShapeDivide < 2 Or lAOIShapeDivide > 20 Then lAOIShapeDivide = 5
            SettingsAccessor.Settings.BezierSmoothness = lAOIShapeDivide
            SettingsAccessor.Settings.Save()
            '
            pInvalidArea = New ESRI.ArcGIS.Carto.InvalidArea
            pInvalidArea.Display = m_pEditor.Display
            pC = New ESRI.ArcGIS.Framework.MouseCursor

            '0  crsrDefault()  Default cursor
            '1  crsrArrow() Arrow cursor
            '2  crsrWait()      Hourglass cursor
            '3  crsrCross()    Cross cursor
            pC.SetCursor(2)
            ' The flag records that an operation is open, so the Catch aborts only a started
            ' operation and never one already stopped.
            m_pEditor.StartOperation()
            bOperationOpen = True
            ' The runner receives the feature class, the selected cursor, the feature count, the
            ' validated smoothness and the shared invalid area.
            plreturn = MapSession.GenFunRunner.ET_SmoothRun(theFC, lFeaCursor, ResourceStrings.GetString(14816), lAOIShapeDivide, 0, lFeaCount, pInvalidArea, pTopCurEDlayerSpatRef, CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.AppRef))
            ' The whole layer extent is invalidated, not just the edited features, so the entire
            ' layer redraws.
            pInvalidArea.Add(pTopCurEDlayerGeo.Extent)
            ' All screen caches are redrawn, not just the active one.
            pInvalidArea.Invalidate(ESRI.ArcGIS.Display.esriScreenCache.esriAllScreenCaches)
            m_pEditor.StopOperation(ResourceStrings.GetString(14868))
            ' The flag is cleared right after StopOperation, so a failure in the table refresh is
            ' reported without aborting the finished edit.
            bOperationOpen = False
            TableRefresher.ET_RefreshTable(pTopCurEdLayer)

        Catch
            If bOperationOpen Then
                bOperationOpen = False
                m_pEditor.AbortOperation()
            End If
            MsgBox(ResourceStrings.GetString(339) & (Err.Number) & ResourceStrings.GetString(352) & (Err.Description) & ResourceStrings.GetString(357) & (Err.Source) & ResourceStrings.GetString(4329))
        Finally

            ' This cleanup runs on every exit path, including the early Exit Subs. m_pEditor is a
            ' field that later clicks reuse, so it is left alone here.
            MapHelpers.ETReleaseObject(m_pMxDoc) : MapHelpers.ETReleaseObject(m_pMapCur) : MapHelpers.ETReleaseObject(lFeaCursor)
            pTopCurEdLayer = Nothing : pInvalidArea = Nothing : pC = Nothing : theFC = Nothing
            pTopCurEDlayerGeo = Nothing : m_MapExtent = Nothing
        End Try


    End Sub

End Class
End Namespace
