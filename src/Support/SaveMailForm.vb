' Presents save and mail buttons, and the save button opens SaveDialog modally. Nothing here
' reacts to that dialog's result, so unlike the file-open form, this form stays open after a file
' is chosen.
Namespace Support
Friend Class SaveMailForm

    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        AddHandler Me.FormClosed, AddressOf Me.SaveMailForm_FormClosed
        AddHandler SaveButton.Click, AddressOf Me.SaveButton_Click
        AddHandler MailButton.Click, AddressOf Me.MailButton_Click
    End Sub

    Private Sub SaveMailForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
    End Sub

    Private Sub SaveButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        SaveDialog.ShowDialog()
    End Sub

    Private Sub MailButton_Click(ByVal sender As Object, ByVal e As EventArgs)
    End Sub
End Class
End Namespace
