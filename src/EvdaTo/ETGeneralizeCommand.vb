' Adds an ArcMap editor command that generalizes the selected features of the editor's current
' layer, using a tolerance the user enters. OnCreate stores the application hook and subscribes to
' editor events through m_pEditorEvents. The start-editing and stop-editing handlers set
' m_blEnabled from a license check, and Enabled reports that flag. OnClick gathers the layer, the
' spatial references and the selection, asks for a tolerance and saves it to settings. It then
' runs the generalization inside one editor operation, so the work can be undone as one step or
' aborted on error, and it redraws and refreshes the table afterwards.
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor

Namespace EvdaTo
''' <summary>
''' The three GUID constants below feed this attribute, so changing any of them gives the component
''' a new COM identity that must be registered again.
''' </summary>
<ComClass(ETGeneralizeCommand.ClassId, ETGeneralizeCommand.InterfaceId, ETGeneralizeCommand.EventsId), _
ProgId("RenveTia10.ETGeneralizeCommand")> _
Public NotInheritable Class ETGeneralizeCommand
    Inherits BaseCommand
#Region "COM GUIDs"
    Public Const ClassId As String = "a7c20825-e482-41e2-8bc2-ab9f78f24286"
    Public Const InterfaceId As String = "ab981674-d68f-4f94-8d5e-2cd78f48e0fd"
    Public Const EventsId As String = "c284b766-678b-4051-bfa9-3c813548203b"
#End Region


    ''' <summary>
    ''' Set in OnCreate from Support.EditorAccess, and OnClick uses it for the current layer, the
    ''' display and the operation bracket, so OnClick depends on OnCreate having received an
    ''' IMxApplication hook.
    ''' </summary>
    Private m_Editor As IEditor
    ''' <summary>
    ''' The same editor object cast to the class that raises events, so that the WithEvents handlers
    ''' below receive OnStartEditing and OnStopEditing.
    ''' </summary>
    Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
    ''' <summary>
    ''' Starts as False, so the command stays disabled until the first editing event sets it.
    ''' </summary>
    Private m_blEnabled As Boolean

    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ETGeneralizeCommand.RegisterFunctionImpl(registerType)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ETGeneralizeCommand.UnregisterFunctionImpl(registerType)
    End Sub

    ''' <summary>
    ''' Formats resource string 1 with the class GUID to build the key registered in the ArcMap
    ''' commands category; UnregisterFunctionImpl builds the same key the same way, so both must
    ''' stay in step.
    ''' </summary>
    Private Shared Sub RegisterFunctionImpl(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        Dim s As String
        s = String.Format(Support.ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Register(s)
    End Sub

    Private Shared Sub UnregisterFunctionImpl(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        Dim s As String
        s = String.Format(Support.ResourceStrings.GetString(1), registerType.GUID)
        MxCommands.Unregister(s)
    End Sub

#Region "SydaTro Menu Interface Members"

    ''' <summary>
    ''' Fills the BaseCommand caption, message, tooltip, name and category from the resource table;
    ''' the message and the tooltip share one entry.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        MyBase.m_category = Support.ResourceStrings.GetString(71)
        MyBase.m_caption = Support.ResourceStrings.GetString(14120)
        MyBase.m_message = Support.ResourceStrings.GetString(14141)
        MyBase.m_toolTip = Support.ResourceStrings.GetString(14141)
        MyBase.m_name = Support.ResourceStrings.GetString(14200)
        MyBase.m_helpID = 1010
        MyBase.m_helpFile = Support.MapSession.HelpFilePath

        MyBase.m_checked = False

    End Sub

    ''' <summary>
    ''' Only an IMxApplication hook is accepted; it is stored in Support.MapSession for other
    ''' classes, and the editor events are wired up here. Any other non-null hook disables the
    ''' command, while a null hook leaves m_enabled unchanged.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                If TypeOf hook Is IMxApplication Then
                    Support.MapSession.MxApplication = CType(hook, IMxApplication)

                    m_Editor = Support.EditorAccess.GetEditor()
                    m_pEditorEvents = CType(m_Editor, ESRI.ArcGIS.Editor.Editor)

                    ' Unless an editing event has already fired, m_blEnabled is still False here.
                    m_enabled = m_blEnabled
                Else : m_enabled = False
                End If
            End If
        Catch ex As Exception
            ' Errors are shown to the user instead of being rethrown out of OnCreate.
            Dim vbrslts As MsgBoxResult
            vbrslts = MsgBox(Err.Description, MsgBoxStyle.OkOnly, Support.ResourceStrings.GetString(71))
        End Try
    End Sub

    ''' <summary>
    ''' Returns the cached flag. Only m_pEditorEvents_OnStartEditing and m_pEditorEvents_OnStopEditing change it.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return m_blEnabled
        End Get
    End Property

    ''' <summary>
    ''' Runs when an edit session starts; the command becomes available only if the license check
    ''' keyed by resource 4537 passes.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStartEditing() Handles m_pEditorEvents.OnStartEditing
        Try
            m_blEnabled = Support.GeoHelper.CheckLicense(Support.ResourceStrings.GetString(4537))
        Catch ex As Exception
            ' On any error the command is disabled, so it cannot run without a passed license
            ' check.
            m_blEnabled = False
            Dim strError As String
            ' The message is built as a prefix, the error number, the description, the source and
            ' a final resource string; each handler uses the same layout with a different last
            ' entry.
            strError = Support.ResourceStrings.GetString(339) + CStr(Err.Number) + Support.ResourceStrings.GetString(352) + Err.Description + Support.ResourceStrings.GetString(357) + Err.Source + Support.ResourceStrings.GetString(4546)
            Dim vbRslts As MsgBoxResult
            vbRslts = MsgBox(strError)
        End Try

    End Sub

    ''' <summary>
    ''' Unlike m_pEditorEvents_OnStartEditing, a failure here leaves the flag at its previous value.
    ''' </summary>
    Private Sub m_pEditorEvents_OnStopEditing() Handles m_pEditorEvents.OnStopEditing
        Try
            ' The flag is recomputed with the same check used at start, so stopping an edit
            ' session does not by itself disable the command.
            m_blEnabled = Support.GeoHelper.CheckLicense(Support.ResourceStrings.GetString(4537))
        Catch ex As Exception
            Dim strError As String
            strError = Support.ResourceStrings.GetString(339) + CStr(Err.Number) + Support.ResourceStrings.GetString(352) + Err.Description + Support.ResourceStrings.GetString(357) + Err.Source + Support.ResourceStrings.GetString(4629)
            Dim vbRslts As MsgBoxResult
            vbRslts = MsgBox(strError)
        End Try
    End Sub

    ''' <summary>
    ''' Expects an active edit session with a current layer, because the current layer and its
    ''' feature class are used without null checks; any failure lands in the Catch block.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim blEnd As Boolean
        Dim pMxDoc As IMxDocument = Nothing
        Dim pMap As IMap = Nothing
        Dim pCurLayer As IEditLayers = Nothing
        Dim pCursor As IFeatureCursor = Nothing
        Dim HasCurve As Integer
        Dim pCurFClass As IFeatureClass
        Dim pCurGeoDS As IGeoDataset
        Dim pFeatureLayer As IFeatureLayer
        Dim pCurSR, pMapSR As ISpatialReference
        Dim dOffDist As Double
        Dim bParallelEach As Boolean
        Dim pInvalidArea As IInvalidArea
        Dim app As IApplication
        Dim pFullEnvelope As IEnvelope
        Dim editCursor As IMouseCursor
        Dim blOpStarted As Boolean = False

        Try
            ' Creates the shared runner on first use and then reuses it through
            ' Support.MapSession.
            If Support.MapSession.GenFunRunner Is Nothing Then Support.MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
            app = CType(Support.MapSession.MxApplication, IApplication)
            pMxDoc = CType(app.Document, IMxDocument)
            pMap = pMxDoc.FocusMap
            pMapSR = pMap.SpatialReference
            ' The visible map extent, which is passed to the tolerance input form.
            pFullEnvelope = pMxDoc.ActiveView.Extent

            pCurLayer = CType(m_Editor, IEditLayers)
            pFeatureLayer = pCurLayer.CurrentLayer
            pCurFClass = pFeatureLayer.FeatureClass
            pCurGeoDS = CType(pCurFClass, IGeoDataset)
            ' Both the layer's reference and the map's reference go to the runner, so it can work
            ' between the two.
            pCurSR = pCurGeoDS.SpatialReference

            ' Returns a cursor over the layer's selected features; Nothing means there is no
            ' usable selection, and the command stops before any edit operation is opened.
            pCursor = Support.GeoHelper.GetSelectedFeatures(HasCurve, pCurSR, pFeatureLayer, Support.ResourceStrings.GetString(287))
            If pCursor Is Nothing Then
                MsgBox(Support.ResourceStrings.GetString(13973))
                Exit Sub
            End If

            '==============================================================
            'Get user inputs
            Dim vResult As Support.NumericInputForm

            vResult = New Support.NumericInputForm
            ' The tolerance saved last time becomes the form's default, converted to text with
            ' CStr.
            dOffDist = Support.SettingsAccessor.Settings.GenTol
            bParallelEach = Support.SettingsAccessor.Settings.GenParEach
            dOffDist = vResult.getModalResult(Support.ResourceStrings.GetString(14074), CStr(dOffDist), Support.ResourceStrings.GetString(6825), False, pFullEnvelope)

            ' A zero or negative tolerance shows a message and ends the click without saving; for
            ' example, 0.5 passes and becomes the next default.
            If dOffDist <= 0 Then
                Dim vbrslts As MsgBoxResult
                vbrslts = MsgBox(Support.ResourceStrings.GetString(12453))
                Exit Sub
            End If
            ' Saved only after validation, so a rejected value never overwrites the stored
            ' tolerance.
            Support.SettingsAccessor.Settings.GenTol = dOffDist
            Support.SettingsAccessor.Settings.Save()

            '==============================================================

            pInvalidArea = New InvalidArea
            ' The invalid area draws on the editor's display; the layer extent is added after the
            ' run so the edited region is redrawn.
            pInvalidArea.Display = m_Editor.Display

            editCursor = New MouseCursor()
            editCursor.SetCursor(2)      ' 2 is the hourglass

            ' The operation opens only after all input is gathered, so an exit at the earlier
            ' checks leaves nothing on the undo stack.
            m_Editor.StartOperation()
            ' Lets the Catch block abort only an operation that was actually opened.
            blOpStarted = True

            ' The runner generalizes the features from the cursor with the tolerance; its Boolean
            ' result goes into blEnd.
            blEnd = Support.MapSession.GenFunRunner.ET_Generalize(pCursor, dOffDist, pCurSR, pMapSR, HasCurve, pInvalidArea, CType(Support.MapSession.MxApplication, AppRef))

            '====================================================================================
            pInvalidArea.Add(pCurGeoDS.Extent)
            ' Clearing every screen cache makes all cached layers redraw within the layer extent,
            ' not only the edited one.
            pInvalidArea.Invalidate(esriScreenCache.esriAllScreenCaches)
            '==================================================================================

            m_Editor.StopOperation(Support.ResourceStrings.GetString(14093))
            ' Cleared right after StopOperation, so an error in the table refresh does not try to
            ' abort an operation that has already finished.
            blOpStarted = False
            Support.TableRefresher.ET_RefreshTable(pFeatureLayer)

        Catch ex As Exception
            Dim strError As String
            strError = Support.ResourceStrings.GetString(339) + CStr(Err.Number) + Support.ResourceStrings.GetString(352) + Err.Description + Support.ResourceStrings.GetString(357) + Err.Source + Support.ResourceStrings.GetString(4329)
            ' Rolls back partial edits so that no half-finished generalization stays in the edit
            ' session.
            If blOpStarted Then m_Editor.AbortOperation()
            MsgBox(strError)
        Finally
            ' COM references to the document, the map and the cursor are released explicitly; the
            ' other locals are only set to Nothing.
            Support.MapHelpers.ETReleaseObject(pMxDoc)
            Support.MapHelpers.ETReleaseObject(pMap)
            Support.MapHelpers.ETReleaseObject(pCursor)
            pFeatureLayer = Nothing
            pInvalidArea = Nothing
            editCursor = Nothing
            pCurFClass = Nothing
            pCurGeoDS = Nothing
            pFullEnvelope = Nothing
        End Try

    End Sub

#End Region

End Class
End Namespace
