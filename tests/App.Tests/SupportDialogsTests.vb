Imports ESRI.ArcGIS.Geometry
Imports Support

''' <summary>
''' The input dialogs the tools open, answered as a person would, through getModalResult with the
''' argument shapes the tools pass: what each gives back is what its callers read.
''' </summary>
Public Class SupportDialogsTests
    Private ReadOnly s As ArcMapHost.HostSession

    ''' <summary>
    ''' Runs before each test, since xUnit builds a new instance of the class for every test.
    ''' Dialogs is reset first, then a fresh session is made. Its application is handed to
    ''' MapSession so that forms reading MapSession.MxApplication get this session.
    ''' </summary>
    Public Sub New()
        Dialogs.Reset()
        s = New ArcMapHost.HostSession()
        MapSession.MxApplication = s.Application
    End Sub

    ' The tools pass a small envelope around the cursor.
    Private Shared Function CursorEnvelope() As IEnvelope
        Dim pt As New ESRI.ArcGIS.Geometry.Point() With {.X = 10, .Y = 10}
        Dim pEnv As IEnvelope = pt.Envelope
        ' With asRatio True the envelope is scaled about its centre by 1.1 each way, so it stays
        ' centred on the point (10, 10).
        pEnv.Expand(1.1, 1.1, True)
        Return pEnv
    End Function

    ' Under Xvfb no window manager activates a dialog; this raises Activated as one would.
    Private Shared Sub Activate(ByVal f As Form)
        ' OnActivated is protected, so it is found with the NonPublic and Instance binding flags.
        ' It is then invoked with EventArgs.Empty, which raises Activated and runs the form's own
        ' handler for it.
        GetType(Form).GetMethod("OnActivated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub NumberDialogsGiveTheTypedNumberAndZeroForText()
        ' The answer is queued before the dialog is opened because getModalResult does not return
        ' until the dialog closes. The queued callback fills the box and presses OK from inside
        ' it.
        Dialogs.Answer(Of NumericInputForm)(Sub(f)
                                                f.ValueTextBox.Text = "7"
                                                f.OkButton.PerformClick()
                                            End Sub)
        Assert.Equal(7.0, New NumericInputForm().getModalResult(ResourceStrings.GetString(57098), "5", ResourceStrings.GetString(6825), False, CursorEnvelope()))

        Dialogs.Answer(Of NumericInputForm)(Sub(f)
                                                f.ValueTextBox.Text = "abc"
                                                f.OkButton.PerformClick()
                                            End Sub)
        ' Text that is not a number comes back as 0.0 rather than as an error. The Assert.Empty at
        ' the end shows that this case puts up no message either.
        Assert.Equal(0.0, New NumericInputForm().getModalResult(ResourceStrings.GetString(57098), "5", ResourceStrings.GetString(6825), False, CursorEnvelope()))

        Dialogs.Answer(Of ValueInputForm)(Sub(f)
                                              ' The third argument of
                                              ' ValueInputForm.getModalResult, "20", is what the
                                              ' dialog shows in ValueLabel. The typed "3" comes
                                              ' back as the Double 3.0.
                                              Assert.Equal("20", f.ValueLabel.Text)
                                              f.ValueTextBox.Text = "3"
                                              f.OkButton.PerformClick()
                                          End Sub)
        Assert.Equal(3.0, New ValueInputForm().getModalResult("t", "m", "20", "m2", "10", ResourceStrings.GetString(6825), False, CursorEnvelope()))
        Assert.Empty(Dialogs.Messages)
    End Sub

    <Fact>
    Public Sub TextDialogGivesTextForTheTextTypeAndOnlyNumbersOtherwise()
        Dialogs.Answer(Of TextInputForm)(Sub(f)
                                             f.ValueTextBox.Text = "road 1"
                                             f.OkButton.PerformClick()
                                         End Sub)
        Assert.Equal("road 1", New TextInputForm().getModalResult("t", "", "Text", False, CursorEnvelope()))

        Dialogs.Answer(Of TextInputForm)(Sub(f)
                                             f.ValueTextBox.Text = "road 1"
                                             f.OkButton.PerformClick()
                                         End Sub)
        ' The same typed text, given a type other than "Text", is not a number. So the result is
        ' ResourceStrings.Messages(216) rather than "road 1".
        Assert.Equal(ResourceStrings.Messages(216), New TextInputForm().getModalResult("t", "", ResourceStrings.GetString(6825), False, CursorEnvelope()))
    End Sub

    <Fact>
    Public Sub MultiValueDialogsJoinTheirFieldsAsTheirCallersSplit()
        Dialogs.Answer(Of DualInputDialog)(Sub(f)
                                               f.FirstTextBox.Text = "0.5"
                                               f.SecondTextBox.Text = "2"
                                               f.OkButton.PerformClick()
                                           End Sub)
        Dim sDual = New DualInputDialog().getModalResult(ResourceStrings.GetString(12344), "1", "1", ResourceStrings.GetString(12359), ResourceStrings.GetString(12382), ResourceStrings.GetString(6825), ResourceStrings.GetString(6825), False, False, CursorEnvelope())
        ' DualInputDialog returns both boxes as one string, joined by
        ' ResourceStrings.GetString(12401). Splitting on that same string gives back the two typed
        ' values in order.
        Assert.Equal({"0.5", "2"}, Split(sDual, ResourceStrings.GetString(12401)))

        Dialogs.Answer(Of TripleInputForm)(Sub(f)
                                               f.FirstTextBox.Text = "10"
                                               f.SecondTextBox.Text = "45"
                                               f.ThirdTextBox.Text = "90"
                                               f.OkButton.PerformClick()
                                           End Sub)
        Dim sTriple = New TripleInputForm().getModalResult(ResourceStrings.GetResourceString(38691), "1", "2", "3", "a", "b", "c", "", "", "", False, False, False, CursorEnvelope())
        ' TripleInputForm is split on ResourceStrings.GetResourceString(12401), the same index
        ' read through GetResourceString instead of GetString.
        Assert.Equal({"10", "45", "90"}, Split(sTriple, ResourceStrings.GetResourceString(12401)))

        Dialogs.Answer(Of ComboPromptForm)(Sub(f)
                                               f.Cmb1.Text = "8"
                                               f.Cmb2.Text = "4"
                                               f.CmdOK.PerformClick()
                                           End Sub)
        Dim sCombo = New ComboPromptForm().getModalResult(ResourceStrings.GetString(15039), "5", "5", "a", "b", 2, 20, 3, 10, CursorEnvelope())
        ' ComboPromptForm joins its two combos with ResourceStrings.GetETString(14865), so its
        ' callers split on that string.
        Assert.Equal({"8", "4"}, Split(sCombo, ResourceStrings.GetETString(14865)))
    End Sub

    <Fact>
    Public Sub ChoiceDialogsGiveTheChosenText()
        ' The layers are added Roads first, then Parcels. The PromptDialog list is expected in
        ' that map order.
        s.AddLayer("Roads", esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 0,10 10)"})
        s.AddLayer("Parcels", esriGeometryType.esriGeometryPolygon, {"POLYGON((0 0,5 0,5 5,0 0))"})

        Dialogs.Answer(Of PromptDialog)(Sub(f)
                                            ' Activated is raised before the combo is read. The
                                            ' assertion expects the layer names to be present once
                                            ' it has run.
                                            Activate(f)
                                            Assert.Equal({"Roads", "Parcels"}, f.ValueCombo.Items.Cast(Of String)())
                                            f.ValueCombo.SelectedIndex = 1
                                            f.OkButton.PerformClick()
                                        End Sub)
        ' "Roads" is passed in, but the answer picks index 1. The chosen "Parcels" is returned,
        ' not the passed name.
        Assert.Equal("Parcels", New PromptDialog().getModalResult(ResourceStrings.GetString(11898), ResourceStrings.GetString(9625), "Roads", CursorEnvelope(), ResourceStrings.GetString(4084), False, True))

        Dialogs.Answer(Of ChoiceWithOptionsDialog)(Sub(f)
                                                       Activate(f)
                                                       ' The choice box holds just one item, the string
                                                       ' passed as the last argument of getModalResult.
                                                       Assert.Equal({ResourceStrings.GetString(2112)}, f.ChoiceBox.Items.Cast(Of String)())
                                                       f.ChoiceBox.SelectedIndex = 0
                                                       f.OkButton.PerformClick()
                                                   End Sub)
        Assert.Equal(ResourceStrings.GetString(2112), New ChoiceWithOptionsDialog().getModalResult(ResourceStrings.GetString(2058), ResourceStrings.GetString(2081), "x", CursorEnvelope(), ResourceStrings.GetString(2112)))

        Dialogs.Answer(Of ChoiceDialog)(Sub(f)
                                            ' The text is typed straight into ChoiceBox rather
                                            ' than picked from its items, and that text is what
                                            ' comes back.
                                            f.ChoiceBox.Text = "NAME"
                                            f.OkButton.PerformClick()
                                        End Sub)
        Assert.Equal("NAME", New ChoiceDialog().getModalResult(ResourceStrings.GetString(33926), ResourceStrings.GetString(33963), "", CursorEnvelope()))
    End Sub

    <Fact>
    Public Sub AttributeFormsListTheLayersAndFieldsTheToolsRead()
        Dim roads = s.AddLayer("Roads", esriGeometryType.esriGeometryPolyline, {"LINESTRING(0 0,10 10)"}, {"NAME", "KIND"})
        s.AddLayer("Parcels", esriGeometryType.esriGeometryPolygon, {"POLYGON((0 0,5 0,5 5,0 0))"}, {"OWNER"})

        Dim admin As New AdminForm() With {.MxDocument = s.Document}
        ' AdminForm is registered as MapSession.ExtentHandler while it is open. The assertion
        ' after Close shows that closing the form sets the handler back to Nothing.
        MapSession.ExtentHandler = admin
        admin.Show()
        Assert.Equal({"Roads", "Parcels"}, admin.SourceComboBox.Items.Cast(Of String)())
        Assert.Equal({"Roads", "Parcels"}, admin.TargetComboBox.Items.Cast(Of String)())
        ' Picking the second source layer, Parcels, fills AttributeGrid with one row per field of
        ' that layer. Cell 0 and cell 1 both hold the field name, and cell 2 is a check box.
        admin.SourceComboBox.SelectedIndex = 1
        Assert.Equal({"OWNER"}, admin.AttributeGrid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(0).Value)))
        Assert.Equal("OWNER", admin.AttributeGrid.Rows(0).Cells(1).Value)
        Assert.IsType(Of DataGridViewCheckBoxCell)(admin.AttributeGrid.Rows(0).Cells(2))
        admin.Close()
        Assert.Null(MapSession.ExtentHandler)

        ' DomainAttributeForm lists the fields of the layer being edited. So editing starts on
        ' Roads first, and the grid then shows NAME and KIND, each with a check box in cell 1.
        s.StartEditing(roads)
        Dim attributes As New DomainAttributeForm() With {.MxDocument = s.Document}
        attributes.Show()
        Assert.Equal({"NAME", "KIND"}, attributes.PFlexGridAtt.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(0).Value)))
        Assert.IsType(Of DataGridViewCheckBoxCell)(attributes.PFlexGridAtt.Rows(0).Cells(1))
        attributes.Close()
    End Sub
End Class
