' Helpers for an ArcMap session. ET_ZoomInOutPan re-centres the focus map's visible bounds on a
' point and scales them for zoom in or out. It releases the COM references it took through
' ETReleaseObject. transfer95to100 copies the attribute weightings once into a folder under
' CommonApplicationData, with the sources taken from registry values. The search-tolerance
' functions all share one prompt, which reads and saves SettingsAccessor.Settings.Fuzzy.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry

Namespace Support
Friend Module MapHelpers


#Region "Class Members"

    ''' <summary>
    ''' Releases one reference to a COM object. Nothing is passed as Nothing. Any exception is
    ''' swallowed, so callers can use it freely in cleanup code.
    ''' </summary>
    Public Sub ETReleaseObject(ByRef o As Object)
        Try
            If Not o Is Nothing Then
                Dim lng As Integer
                ' The returned count of remaining references is kept only in a local.
                lng = Runtime.InteropServices.Marshal.ReleaseComObject(o)
            End If
        Catch
        Finally
        End Try
    End Sub


    ''' <summary>
    ''' The map is reached through MapSession.MxApplication, so that must be set before this runs.
    ''' Any failure leaves the view unchanged and is swallowed.
    ''' </summary>
    Public Sub ET_ZoomInOutPan(ByVal pCenter As IPoint, ByVal sMode As String)

        Dim pMxDoc As IMxDocument = Nothing
        Dim pView As IActiveView = Nothing
        Dim pTrans As ESRI.ArcGIS.Display.IDisplayTransformation = Nothing
        Dim o As Object

        Try
            Dim oApp As IApplication = CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.IApplication)
            pMxDoc = CType(oApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            pView = CType(pMxDoc.FocusMap, ESRI.ArcGIS.Carto.IActiveView)
            pTrans = pView.ScreenDisplay.DisplayTransformation

            Dim pEnv As IEnvelope = pTrans.VisibleBounds

            ' Move the envelope to the new center:
            pEnv.CenterAt(pCenter)

            ' Expand with asRatio True scales width and height by the factor about the centre. For
            ' example, a 1000-unit-wide view becomes 800 on zoom in and 1200 on zoom out.
            Select Case sMode

                Case STR_ZOOM_IN
                    pEnv.Expand(0.8, 0.8, True)
                Case STR_ZOOM_OUT
                    pEnv.Expand(1.2, 1.2, True)
                ' Pan only keeps the re-centring. Any other mode string also just pans, because
                ' the bounds are still written back below.
                Case STR_PAN

            End Select

            ' Writing VisibleBounds back is what applies the change. The envelope alone does not
            ' move the view.
            pTrans.VisibleBounds = pEnv

            pView.Refresh()

        Catch
        Finally
            ' The references are released in the Finally block, so they are freed even when the
            ' zoom fails.
            o = pMxDoc
            ETReleaseObject(o)
            o = pView
            ETReleaseObject(o)
            o = pTrans
            ETReleaseObject(o)
        End Try
    End Sub


    Public Sub transfer95to100()
        ' Einmalige Kopie der Gewichtungen in ein neues (anderes) Verzeichnis 
        ' Ab 10.0 Start: Gewichtungen (Attribute factors) unter CommonAppData legen
        ' Die vorher im Programmverzeichnis liegen
        Dim mfrom As String
        Dim mTo As String

        ' The target is the CommonApplicationData folder followed by
        ' gsAttributeFactorsOnServerFolder.
        mfrom = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)

        mTo = mfrom & gsAttributeFactorsOnServerFolder

        Dim f As New System.IO.FileInfo(mTo)

        Try

            ' A file already present at the target path means the copy ran before, so nothing is
            ' read or copied.
            If f.Exists Then  ' schon kopiert, also alles erledigt
                Exit Sub
            End If

            Dim msource1, msource2 As String


            Dim mauftrag As String = ConfigUtilities.ReadRegistryString(Microsoft.Win32.RegistryHive.LocalMachine, "Deckgleich", "FremdeGewichtungen", NO_BTEXT_NAME)
            ' The machine-wide "Deckgleich" value is tried first. Only when it yields
            ' NO_BTEXT_NAME are the per-user values consulted.
            If mauftrag = NO_BTEXT_NAME Then
                mauftrag = ConfigUtilities.ReadRegistryString(Microsoft.Win32.RegistryHive.CurrentUser, "Alte Gewichtungen bernehmen", "FremdeGewichtungen", NO_BTEXT_NAME)
                ' In the per-user branch, the copy runs only when that value yields something
                ' other than NO_BTEXT_NAME.
                If mauftrag <> NO_BTEXT_NAME Then
                    msource1 = ConfigUtilities.ReadRegistryString(Microsoft.Win32.RegistryHive.CurrentUser, "Gewichtungen_gemeinsam.mdb", "FremdeGewichtungen1", NO_BTEXT_NAME)
                    msource2 = ConfigUtilities.ReadRegistryString(Microsoft.Win32.RegistryHive.CurrentUser, "Gewichtungen_gemeinsam.mdb", "FremdeGewichtungen2", NO_BTEXT_NAME)
                    Call ConfigUtilities.CopyWeightings(mauftrag, msource1, msource2)

                End If
            Else

                msource1 = ConfigUtilities.ReadRegistryString(Microsoft.Win32.RegistryHive.LocalMachine, "Gewichtungen_Allplan.mdb", "FremdeGewichtungen1", NO_BTEXT_NAME)
                msource2 = ConfigUtilities.ReadRegistryString(Microsoft.Win32.RegistryHive.LocalMachine, "Gewichtungen_Allplan.mdb", "FremdeGewichtungen2", NO_BTEXT_NAME)
                Call ConfigUtilities.CopyWeightings(mauftrag, msource1, msource2)

            End If


        Catch ex As Exception
            ' Errors are traced and not rethrown, so a failed copy does not stop the caller.
            System.Diagnostics.Trace.TraceError("transfer95to100: " & ex.ToString())
        End Try
    End Sub

#End Region

#Region "Search tolerance prompt"

    ''' <summary>
    ''' The S key of the tools that search with the Fuzzy setting: asks for the search tolerance
    ''' in a numeric dialog placed at pEnv and saves it when it is above zero (zero or less keeps
    ''' the stored value). Returns the setting as it then stands.
    ''' </summary>
    Private Function PromptFuzzy(ByVal pEnv As IEnvelope) As Double
        Dim pForm As New NumericInputForm
        Dim dFuzzy As Double = SettingsAccessor.Settings.Fuzzy
        ' The current setting is offered as the default text.
        dFuzzy = pForm.getModalResult("Fuzzy", CStr(dFuzzy), ResourceStrings.GetString(6825), False, pEnv)
        pForm.Dispose()
        ' Zero or a negative entry saves nothing. For example, entering 0 with a stored 2.5
        ' returns 2.5.
        If dFuzzy > 0 Then
            SettingsAccessor.Settings.Fuzzy = dFuzzy
            SettingsAccessor.Settings.Save()
        End If
        Return SettingsAccessor.Settings.Fuzzy
    End Function

    ''' <summary>
    ''' This and each following public function only forward to PromptFuzzy. All of them therefore
    ''' show the same prompt and change the same stored setting.
    ''' </summary>
    Public Function asb(ByVal pEnv As IEnvelope) As Double
        Return PromptFuzzy(pEnv)
    End Function
    Public Function ET_ExtendGetLength(ByVal pEnv As IEnvelope) As Double
        Return PromptFuzzy(pEnv)
    End Function
    Public Function ET_Find_RT_Bias(ByVal pEnv As IEnvelope) As Double
        Return PromptFuzzy(pEnv)
    End Function
    Public Function ETLength(ByVal pEnv As IEnvelope) As Double
        Return PromptFuzzy(pEnv)
    End Function
    Public Function ETNearestVertexDistance(ByVal pEnv As IEnvelope) As Double
        Return PromptFuzzy(pEnv)
    End Function
    Public Function getFuzzyValue(ByVal pEnv As IEnvelope) As Double
        Return PromptFuzzy(pEnv)
    End Function
    Public Function GetTolerance(ByVal pEnv As IEnvelope) As Double
        Return PromptFuzzy(pEnv)
    End Function
    Public Function MeasureEnvelope(ByVal pEnv As IEnvelope) As Double
        Return PromptFuzzy(pEnv)
    End Function
    Public Function SelectFeaturesInEnvelope(ByVal pEnv As IEnvelope) As Double
        Return PromptFuzzy(pEnv)
    End Function
    Public Function Snapping(ByVal pEnv As IEnvelope) As Double
        Return PromptFuzzy(pEnv)
    End Function

#End Region

End Module
End Namespace
