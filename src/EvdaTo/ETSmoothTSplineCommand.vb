' Smooths the selected features of the editor's current layer with a T-spline routine, using
' smoothness and tension values the user confirms in a prompt. COM registration hooks add and
' remove the command under an id built from its GUID. OnCreate ties the command to ArcMap and
' subscribes to the editor's start and stop editing events. Each of those events sets the enabled
' flag from a license check, and Enabled reports that flag. OnClick reads the selection, validates
' and saves both parameters, and runs the smoothing inside one editor operation, aborting it on
' failure.
Imports System
Imports System.Runtime.InteropServices
Imports System.Drawing


Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports Support

Namespace EvdaTo

    ''' <summary>
    ''' The ClassId, InterfaceId and EventsId constants plus the ProgId form the COM identity;
    ''' changing any of them makes existing registrations stop matching this class.
    ''' </summary>
    <ComClass(ETSmoothTSplineCommand.ClassId, ETSmoothTSplineCommand.InterfaceId, ETSmoothTSplineCommand.EventsId)> _
    <ProgId("RenveTia10.ETSmoothTSplineCommand")> _
    Public NotInheritable Class ETSmoothTSplineCommand : Inherits BaseCommand

#Region "COM GUIDs"
        Public Const ClassId As String = "37de4681-1fda-4831-ba58-16e16a076682"
        Public Const InterfaceId As String = "c190187c-0e8d-4daf-93a1-ed4f5b84d8e6"
        Public Const EventsId As String = "bad07c27-cd24-499d-aab3-05dda9a8c41a"
#End Region

        'Registration Function---------------------------------------
        <ComRegisterFunction()> _
        <ComVisible(False)> _
        Public Shared Sub RegisterFunction(ByVal registerType As Type)
            ' Required for ArcGIS Component Category Registrar support
            ETSmoothTSplineRegister(registerType)
        End Sub

        ''' <summary>
        ''' Mirror of RegisterFunction, run during COM unregistration so the same category id is
        ''' removed.
        ''' </summary>
        <ComUnregisterFunction()> _
        <ComVisible(False)> _
        Public Shared Sub UnregisterFunction(ByVal registerType As Type)
            ' Required for ArcGIS Component Category Registrar support
            ETSmoothTSplineUnregister(registerType)
        End Sub

        ''' <summary>
        ''' The id comes from the GPUIDFormat resource filled with the type GUID;
        ''' ETSmoothTSplineUnregister builds it the same way, so both must keep the same format for
        ''' removal to find the entry.
        ''' </summary>
        Private Shared Sub ETSmoothTSplineRegister(ByVal t As Type)
            Dim id As String = String.Format(My.Resources.GPUIDFormat, t.GUID)
            MxCommands.Register(id)
        End Sub

        Private Shared Sub ETSmoothTSplineUnregister(ByVal t As Type)
            Dim id As String = String.Format(My.Resources.GPUIDFormat, t.GUID)
            MxCommands.Unregister(id)
        End Sub
#Region "Attributes"
        ''' <summary>
        ''' Set in OnCreate and used by OnClick for the current layer, display and edit operation,
        ''' so OnClick relies on OnCreate having received an ArcMap hook.
        ''' </summary>
        Private pETStandartEditor As IEditor
        ''' <summary>
        ''' Assigning this WithEvents field attaches the OnStartEditing and OnStopEditing handlers
        ''' below; while it is Nothing they never run.
        ''' </summary>
        Private WithEvents m_pEditorEvents As ESRI.ArcGIS.Editor.Editor
        ''' <summary>
        ''' Starts False, so the command stays disabled until an editing event passes the license
        ''' check.
        ''' </summary>
        Private m_bEnabled As Boolean 'Private ReadOnly Property Enabled'

#End Region


        'static ekleyelim.
        Private Shared s_pgc As New System.Collections.Generic.List(Of WeakReference)

        ''' <summary>
        ''' Each instance is recorded as a weak reference in the shared list, which does not keep it
        ''' alive; SyncLock guards the list because all instances share it.
        ''' </summary>
        Public Sub New()
            SyncLock s_pgc
                s_pgc.Add(New WeakReference(Me))
            End SyncLock

            MyBase.m_category = My.Resources.ProgIDET
            MyBase.m_caption = My.Resources.CaptionSmoothTSpline
            MyBase.m_message = My.Resources.MSmoothTSpline
            MyBase.m_toolTip = My.Resources.MSmoothTSpline
            MyBase.m_name = My.Resources.CaptionETSmoothTSplineCommand

            MyBase.m_helpID = 1011
            MyBase.m_helpFile = MapSession.HelpFilePath

            MyBase.m_checked = False

        End Sub

        ''' <summary>
        ''' Only an IMxApplication hook is accepted; a Nothing hook leaves every field unchanged.
        ''' </summary>
        Public Overrides Sub OnCreate(ByVal hook As Object)


            Try
                If (Not hook Is Nothing) Then
                    If (TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication) Then

                        ' Re-assign the hook to the application
                        MapSession.MxApplication = CType(hook, ESRI.ArcGIS.ArcMapUI.IMxApplication)

                        pETStandartEditor = EditorAccess.getEditor()
                        ' Casting the editor to the Editor class and storing it in the WithEvents
                        ' field subscribes this command to its edit-session events.
                        m_pEditorEvents = CType(pETStandartEditor, ESRI.ArcGIS.Editor.Editor)

                        MyBase.m_enabled = m_bEnabled

                    Else
                        ' Disable if it is not ArcMap
                        MyBase.m_enabled = False
                    End If

                End If

            Catch ex As Exception
                MsgBox(Err.Description, , My.Resources.ProgIDET)
            End Try

        End Sub

        ''' <summary>
        ''' Availability follows the flag set by the edit-session handlers rather than m_enabled.
        ''' </summary>
        Public Overrides ReadOnly Property Enabled() As Boolean
            Get
                Return Me.m_bEnabled
            End Get
        End Property 'Enabled

        ''' <summary>
        ''' When editing starts, the command is enabled only if the manual-edit license check
        ''' passes; an exception disables it and shows the error number, description and source.
        ''' </summary>
        Private Sub checkForManualEdit() Handles m_pEditorEvents.OnStartEditing
            Try
                m_bEnabled = GeoHelper.CheckLicense(myAuthorization.ETManualEdit)

            Catch ex As Exception
                m_bEnabled = False
                Dim lngERRNumber As Long = Err.Number
                Dim strErrDescription As String = Err.Description
                Dim strErrSource As String = Err.Source

                MsgBox("Error: " & lngERRNumber & Chr(13) & _
                   "Description: " & strErrDescription & Chr(13) & _
                   "Source: " & strErrSource & Chr(13) & _
                   "Procedure: OnStartEditing", MsgBoxStyle.OkOnly)

            End Try

        End Sub

        ''' <summary>
        ''' When editing stops, the same check runs again; on an exception this handler shows the
        ''' error but leaves the flag as it was.
        ''' </summary>
        Private Sub checkForManualEditWarning() Handles m_pEditorEvents.OnStopEditing

            Try
                m_bEnabled = GeoHelper.CheckLicense(myAuthorization.ETManualEdit)
            Catch ex As Exception
                Dim lngERRNumber As Long = Err.Number
                Dim strErrDescription As String = Err.Description
                Dim strErrSource As String = Err.Source
                Dim VbMsgboxResult As MsgBoxResult
                VbMsgboxResult = MsgBox("Error: " & lngERRNumber & Chr(13) & _
                   "Description: " & strErrDescription & Chr(13) & _
                   "Source: " & strErrSource & Chr(13) & _
                   "Procedure: OnStartEditing", MsgBoxStyle.OkOnly)


            End Try

        End Sub

        ''' <summary>
        ''' Butona tıklama olayı bu methodta yapılacak
        ''' </summary>
        Public Overrides Sub OnClick()
            ' Starts at 0 and is passed both to the selection helper and to the smoothing run.
            Dim lngResponseTime As Integer
            Dim bResult As Boolean
            Dim pCursor As ESRI.ArcGIS.Framework.IMouseCursor
            Dim m_pAppRef As ESRI.ArcGIS.Framework.AppRef
            Dim vHelpKeyArray() As String 'ErrNumber,ErrDescription,errsource istenilen yerde gosterilmek icin.
            Dim vReleaseObject As Object

            Dim pMxDocument As ESRI.ArcGIS.ArcMapUI.IMxDocument
            Dim pMap As ESRI.ArcGIS.Carto.IMap
            Dim pEditLayers As ESRI.ArcGIS.Editor.IEditLayers
            Dim pTargetFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
            Dim pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer
            Dim pMyDataSet As ESRI.ArcGIS.Geodatabase.IGeoDataset
            Dim pSREnv As ESRI.ArcGIS.Geometry.IEnvelope
            Dim pInvalidAreaOrig As ESRI.ArcGIS.Geodatabase.IInvalidArea
            Dim tsmooth As Short
            Dim ttension As Short
            Dim pSpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
            Dim pMapSpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
            Dim inputstring As String
            Dim sJobName As String
            Dim bOperationStarted As Boolean

            ' Cleared first so the Finally block can release them even when the Try exits before
            ' they are assigned.
            pMxDocument = Nothing
            pMap = Nothing
            pEditLayers = Nothing
            pFeatureCursor = Nothing

            Try
                ' The smoothing runner is created once and kept in MapSession for later clicks.
                If MapSession.GenFunRunner Is Nothing Then
                    MapSession.GenFunRunner = New GenFunRuntime.TGTEGenFunRunClass
                End If

                'Getting pActiveView to obtain current display extent
                'Getting Geometry Enevelope for passing Active View and Target Layer
                pMxDocument = CType(CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.IApplication).Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
                pMap = pMxDocument.FocusMap
                pMapSpatialReference = pMap.SpatialReference
                ' The current view extent is passed to the parameter prompt.
                pSREnv = pMxDocument.ActiveView.Extent


                ' The target is the editor's current layer; with no current layer, reading
                ' FeatureClass throws and the Catch reports it.
                pEditLayers = CType(pETStandartEditor, ESRI.ArcGIS.Editor.IEditLayers)
                pFLayer = pEditLayers.CurrentLayer
                pTargetFeatureClass = pFLayer.FeatureClass

                pMyDataSet = CType(pTargetFeatureClass, IGeoDataset)
                ' Selection and smoothing use the layer's spatial reference, not the map's.
                pSpatialReference = pMyDataSet.SpatialReference

                pFeatureCursor = GeoHelper.GetSelectedFeatures(lngResponseTime, pSpatialReference, pFLayer, "T-Smooth")

                ' No cursor means nothing to smooth; the method exits before any edit operation is
                ' opened, so there is nothing to abort.
                If pFeatureCursor Is Nothing Then
                    MsgBox(ResourceStrings.GetString(13671), MsgBoxStyle.OkOnly)
                    Exit Sub
                End If

                ' The last saved values seed the prompt defaults.
                tsmooth = SettingsAccessor.Settings.TSmoothness
                ttension = SettingsAccessor.Settings.TTension

                ' The prompt answers with one string, smoothness then tension separated by
                ' string 14865. The 2–20 and 1–100 ranges are passed to it, but the bounds are enforced
                ' again below.
                inputstring = (New ComboPromptForm).getModalResult("T-Smooth Param", tsmooth, ttension, "Smooth", "Tension", 2, 20, 1, 100, pSREnv)

                ' Element 0 of the split answer is smoothness; an answer without the separator
                ' gives a one-element array, so reading element 1 below throws and ends in the
                ' Catch.
                If IsNumeric(Split(inputstring, ResourceStrings.GetString(14865))(0)) Then
                    tsmooth = CType(Split(inputstring, ResourceStrings.GetString(14865))(0), Short)
                Else
                    MsgBox(My.Resources.CorrectData, MsgBoxStyle.OkOnly)
                    Exit Sub
                End If
                ' Out-of-range values are replaced, not rejected: 25 becomes 5, 12 is kept; a
                ' number too large for Short, such as 40000, makes CType throw instead.
                If tsmooth < 2 Or tsmooth > 20 Then tsmooth = 5

                If IsNumeric(Split(inputstring, ResourceStrings.GetString(14865))(1)) Then
                    ttension = CType(Split(inputstring, ResourceStrings.GetString(14865))(1), Short)
                Else
                    MsgBox(My.Resources.CorrectData)
                    Exit Sub
                End If
                ' Tension outside 1–100 falls back to 30, so 0 or 150 both become 30.
                If ttension < 1 Or ttension > 100 Then ttension = 30

                ' Settings are saved only after both values parse, so an invalid entry leaves the
                ' stored defaults untouched.
                SettingsAccessor.Settings.TSmoothness = tsmooth
                SettingsAccessor.Settings.TTension = ttension
                SettingsAccessor.Settings.Save()

                ' The invalid area is bound to the editor display and handed to the runner, then
                ' widened below to the whole dataset extent and redrawn in all screen caches.
                pInvalidAreaOrig = (New ESRI.ArcGIS.Carto.InvalidArea())
                pInvalidAreaOrig.Display = pETStandartEditor.Display

                pCursor = New ESRI.ArcGIS.Framework.MouseCursor()
                pCursor.SetCursor(2)

                ' The flag lets the Catch abort only an operation that was actually opened.
                pETStandartEditor.StartOperation()
                bOperationStarted = True

                With MapSession.GenFunRunner
                    sJobName = "Tspline"
                    m_pAppRef = CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.AppRef)
                    ' The runner edits the cursor's features in the target class using both
                    ' parameters, the layer's spatial reference and the shared invalid area.
                    bResult = .ET_SmoothRun(pTargetFeatureClass, pFeatureCursor, sJobName, _
                           tsmooth, ttension, lngResponseTime, pInvalidAreaOrig, pSpatialReference, m_pAppRef)

                End With

                pInvalidAreaOrig.Add(pMyDataSet.Extent)
                pInvalidAreaOrig.Invalidate(esriScreenCache.esriAllScreenCaches)

                ' "Tspline" names the finished operation; clearing the flag keeps a later failure,
                ' such as in the table refresh, from aborting completed edits.
                pETStandartEditor.StopOperation("Tspline")
                bOperationStarted = False

                ' Refreshes the layer's table so open views show the smoothed features.
                TableRefresher.ET_RefreshTable(pFLayer)

            Catch ex As Exception
                ' The message alternates resource labels with Err.Number, Err.Description and
                ' Err.Source, followed by the T-smooth error text.
                vHelpKeyArray = New String() {My.Resources.CorrectSyntax, Err.Number, My.Resources.ErrorDescription, _
                    Err.Description, My.Resources.ErrorSource, Err.Source, My.Resources.TSmoothError}

                MsgBox(vHelpKeyArray(0) + vHelpKeyArray(1) + vHelpKeyArray(2) + vHelpKeyArray(3) + vHelpKeyArray(4) + vHelpKeyArray(5) + vHelpKeyArray(6))
                ' Aborting rolls back any partial edits made inside the open operation.
                If bOperationStarted Then pETStandartEditor.AbortOperation()

            Finally
                ' Runs on every exit path, including the early Exit Sub returns; COM objects go
                ' through ETReleaseObject, the rest are only cleared.
                vReleaseObject = pMxDocument
                MapHelpers.ETReleaseObject(vReleaseObject)
                vReleaseObject = pMap
                MapHelpers.ETReleaseObject(vReleaseObject)
                vReleaseObject = pFeatureCursor
                MapHelpers.ETReleaseObject(vReleaseObject)
                pFLayer = Nothing
                pInvalidAreaOrig = Nothing
                pCursor = Nothing
                pTargetFeatureClass = Nothing
                pMyDataSet = Nothing
                pSREnv = Nothing
            End Try

        End Sub


    End Class 'ETTSplineCommand

End Namespace
