Imports ESRI.ArcGIS.Geometry

''' <summary>
''' The shared layer panel the graphics tools read their layer and field names from, and the
''' settings dialog the settings commands open.
''' </summary>
Public Class SupportFormsTests
    <Fact>
    Public Sub SessionPanelListsTheMapsLayersAndTheFieldsOfTheChosenLayer()
        Dialogs.Reset()
        Dim s As New ArcMapHost.HostSession()
        s.AddLayer("Parcels", esriGeometryType.esriGeometryPolygon, {"POLYGON((0 0,10 0,10 10,0 10,0 0))"}, {"OWNER"}, {New Object() {"a"}})
        s.AddLayer("Roads", esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 0,10 10)"})
        ' The name-combo control hands the application to the panel and embeds its name box.
        Dim control = s.CreateCommand(Of EvdaTo.ETGRNameCombo)()
        ' Creating the ETGRNameCombo command is what leaves the panel in MapSession.Session. The
        ' control's hWnd equals the handle of the panel's NameCombo.
        Dim panel = Support.MapSession.Session
        Assert.Equal(panel.NameCombo.Handle.ToInt32(), control.hWnd)
        panel.Show()
        Try
            ' Each drop-down is opened and closed, as a user would, before its Items are read.
            panel.cboTarget.DroppedDown = True
            panel.cboTarget.DroppedDown = False
            Assert.Equal(New String() {"Parcels", "Roads"}, panel.cboTarget.Items.Cast(Of String)().ToArray())
            panel.cboTarget.SelectedIndex = 0
            panel.cboSureField.DroppedDown = True
            panel.cboSureField.DroppedDown = False
            ' Contains is used because the field list may hold other fields of the layer besides
            ' OWNER.
            Assert.Contains("OWNER", panel.cboSureField.Items.Cast(Of String)())
            Assert.Equal("Parcels", panel.cboTarget.Text)
        Finally
            ' The panel is hidden rather than closed. Closing a form shown with Show disposes it,
            ' and this panel is the shared instance.
            panel.Hide()
        End Try
    End Sub

    <Fact>
    Public Sub SettingsDialogOpensAtTheSavedTabOkSavesTheTypedValueAndCancelSavesNothing()
        Dialogs.Reset()
        Dim s As New ArcMapHost.HostSession()
        Dim command = s.CreateCommand(Of EvdaTo.ETOpenSettingsAlternative)()
        Dim settings = Support.SettingsAccessor.Settings
        Dim oldDist = settings.OffDist, oldTab = settings.CurTab
        Try
            settings.CurTab = 7
            Dim openedAt = -1
            Dialogs.Answer(Of Support.SettingsForm)(
                Sub(f)
                    openedAt = f.tabCon.SelectedIndex
                    ' "abc" in OffDist followed by OK leaves the dialog open with one message. The
                    ' second OK, with "2.5", is the one that saves.
                    Dialogs.Find(Of TextBox)(f, "OffDist").Text = "abc"
                    f.Button1.PerformClick()
                    Dialogs.Find(Of TextBox)(f, "OffDist").Text = "2.5"
                    f.cmbNORTENIXTable.SelectedIndex = 9
                    f.Button1.PerformClick()
                End Sub)
            command.OnClick()
            Assert.Equal(7, openedAt)
            Assert.Single(Dialogs.Messages)
            Assert.Equal(2.5, settings.OffDist)
            ' After the valid OK, CurTab reads 9, the index chosen in cmbNORTENIXTable, and not
            ' the tab the dialog opened at.
            Assert.Equal(9, settings.CurTab)

            Dialogs.Answer(Of Support.SettingsForm)(
                Sub(f)
                    Dialogs.Find(Of TextBox)(f, "OffDist").Text = "9"
                    f.cmdNORTENIXCancel.PerformClick()
                End Sub)
            command.OnClick()
            ' Cancel keeps OffDist at 2.5 even though "9" was typed.
            Assert.Equal(2.5, settings.OffDist)
        Finally
            settings.OffDist = oldDist
            settings.CurTab = oldTab
            ' The settings outlive the test, so the old offset distance and tab are put back and
            ' saved.
            settings.Save()
        End Try
    End Sub
End Class
