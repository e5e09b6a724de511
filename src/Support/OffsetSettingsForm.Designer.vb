Namespace Support
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Class OffsetSettingsForm
        Inherits System.Windows.Forms.Form

        'Form overrides dispose to clean up the component list.
        <System.Diagnostics.DebuggerNonUserCode()> _
        Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
            If Disposing Then
                If Not (Components Is Nothing) Then
                    Components.Dispose()
                End If
            End If
            MyBase.Dispose(Disposing)
        End Sub

        'Required by the Windows Form Designer
        Private Components As System.ComponentModel.IContainer

        Friend WithEvents Label1 As System.Windows.Forms.Label
        Friend WithEvents Label2 As System.Windows.Forms.Label
        Friend WithEvents Label3 As System.Windows.Forms.Label
        Friend WithEvents Label4 As System.Windows.Forms.Label
        Friend WithEvents CloseButton As System.Windows.Forms.Button
        Friend WithEvents OkButton As System.Windows.Forms.Button
        Friend WithEvents Label5 As System.Windows.Forms.Label
        Friend WithEvents Label6 As System.Windows.Forms.Label
        Friend WithEvents RowsTextBox As System.Windows.Forms.TextBox
        Friend WithEvents ColsTextBox As System.Windows.Forms.TextBox
        Friend WithEvents RowOffsetTextBox As System.Windows.Forms.TextBox
        Friend WithEvents ColOffsetTextBox As System.Windows.Forms.TextBox
        Friend WithEvents PreviewPicture As System.Windows.Forms.PictureBox

        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.Label1 = New System.Windows.Forms.Label()
            Me.RowsTextBox = New System.Windows.Forms.TextBox()
            Me.Label2 = New System.Windows.Forms.Label()
            Me.ColsTextBox = New System.Windows.Forms.TextBox()
            Me.Label3 = New System.Windows.Forms.Label()
            Me.RowOffsetTextBox = New System.Windows.Forms.TextBox()
            Me.Label5 = New System.Windows.Forms.Label()
            Me.Label4 = New System.Windows.Forms.Label()
            Me.ColOffsetTextBox = New System.Windows.Forms.TextBox()
            Me.Label6 = New System.Windows.Forms.Label()
            Me.PreviewPicture = New System.Windows.Forms.PictureBox()
            Me.OkButton = New System.Windows.Forms.Button()
            Me.CloseButton = New System.Windows.Forms.Button()
            Me.SuspendLayout()
            Me.Label1.Location = New System.Drawing.Point(12, 14)
            Me.Label1.Name = "Label1"
            Me.Label1.Size = New System.Drawing.Size(110, 20)
            Me.Label1.Text = "Rows"
            Me.RowsTextBox.Location = New System.Drawing.Point(130, 12)
            Me.RowsTextBox.Name = "RowsTextBox"
            Me.RowsTextBox.Size = New System.Drawing.Size(100, 20)
            Me.RowsTextBox.TabIndex = 0
            Me.RowsTextBox.Text = "1"
            Me.Label2.Location = New System.Drawing.Point(12, 42)
            Me.Label2.Name = "Label2"
            Me.Label2.Size = New System.Drawing.Size(110, 20)
            Me.Label2.Text = "Columns"
            Me.ColsTextBox.Location = New System.Drawing.Point(130, 40)
            Me.ColsTextBox.Name = "ColsTextBox"
            Me.ColsTextBox.Size = New System.Drawing.Size(100, 20)
            Me.ColsTextBox.TabIndex = 1
            Me.ColsTextBox.Text = "1"
            Me.Label3.Location = New System.Drawing.Point(12, 70)
            Me.Label3.Name = "Label3"
            Me.Label3.Size = New System.Drawing.Size(110, 20)
            Me.Label3.Text = "Row offset"
            Me.RowOffsetTextBox.Location = New System.Drawing.Point(130, 68)
            Me.RowOffsetTextBox.Name = "RowOffsetTextBox"
            Me.RowOffsetTextBox.Size = New System.Drawing.Size(100, 20)
            Me.RowOffsetTextBox.TabIndex = 2
            Me.RowOffsetTextBox.Text = "0"
            Me.Label5.Location = New System.Drawing.Point(236, 70)
            Me.Label5.Name = "Label5"
            Me.Label5.Size = New System.Drawing.Size(60, 20)
            Me.Label5.Text = ""
            Me.Label4.Location = New System.Drawing.Point(12, 98)
            Me.Label4.Name = "Label4"
            Me.Label4.Size = New System.Drawing.Size(110, 20)
            Me.Label4.Text = "Column offset"
            Me.ColOffsetTextBox.Location = New System.Drawing.Point(130, 96)
            Me.ColOffsetTextBox.Name = "ColOffsetTextBox"
            Me.ColOffsetTextBox.Size = New System.Drawing.Size(100, 20)
            Me.ColOffsetTextBox.TabIndex = 3
            Me.ColOffsetTextBox.Text = "0"
            Me.Label6.Location = New System.Drawing.Point(236, 98)
            Me.Label6.Name = "Label6"
            Me.Label6.Size = New System.Drawing.Size(60, 20)
            Me.Label6.Text = ""
            Me.PreviewPicture.Location = New System.Drawing.Point(300, 12)
            Me.PreviewPicture.Name = "PreviewPicture"
            Me.PreviewPicture.Size = New System.Drawing.Size(120, 108)
            Me.PreviewPicture.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
            Me.OkButton.Location = New System.Drawing.Point(214, 132)
            Me.OkButton.Name = "OkButton"
            Me.OkButton.Size = New System.Drawing.Size(100, 23)
            Me.OkButton.TabIndex = 4
            Me.OkButton.Text = "&OK"
            Me.OkButton.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.CloseButton.Location = New System.Drawing.Point(320, 132)
            Me.CloseButton.Name = "CloseButton"
            Me.CloseButton.Size = New System.Drawing.Size(100, 23)
            Me.CloseButton.TabIndex = 5
            Me.CloseButton.Text = "Close"
            Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.ClientSize = New System.Drawing.Size(432, 168)
            Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label1, Me.RowsTextBox, Me.Label2, Me.ColsTextBox, Me.Label3, Me.RowOffsetTextBox, Me.Label5, Me.Label4, Me.ColOffsetTextBox, Me.Label6, Me.PreviewPicture, Me.OkButton, Me.CloseButton})
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            Me.AcceptButton = Me.OkButton
            Me.CancelButton = Me.CloseButton
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "OffsetSettingsForm"
            Me.ResumeLayout(False)
            Me.PerformLayout()
        End Sub
    End Class
End Namespace
