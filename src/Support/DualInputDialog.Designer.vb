Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class DualInputDialog
	Inherits System.Windows.Forms.Form
#Region "Windows-Form-Designer Generated Code "
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
        MyBase.Dispose(Disposing)
    End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
    Friend WithEvents FirstTextBox As System.Windows.Forms.TextBox
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents FirstLabel As System.Windows.Forms.Label
    Friend WithEvents SecondLabel As System.Windows.Forms.Label
    Friend WithEvents SecondTextBox As System.Windows.Forms.TextBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.FirstLabel = New System.Windows.Forms.Label
        Me.FirstTextBox = New System.Windows.Forms.TextBox
        Me.SecondLabel = New System.Windows.Forms.Label
        Me.SecondTextBox = New System.Windows.Forms.TextBox
        Me.OkButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        Me.FirstLabel.Location = New System.Drawing.Point(12, 12)
        Me.FirstLabel.Name = "FirstLabel"
        Me.FirstLabel.Size = New System.Drawing.Size(360, 32)
        Me.FirstTextBox.Location = New System.Drawing.Point(12, 48)
        Me.FirstTextBox.Name = "FirstTextBox"
        Me.FirstTextBox.Size = New System.Drawing.Size(360, 20)
        Me.FirstTextBox.TabIndex = 0
        Me.SecondLabel.Location = New System.Drawing.Point(12, 76)
        Me.SecondLabel.Name = "SecondLabel"
        Me.SecondLabel.Size = New System.Drawing.Size(360, 32)
        Me.SecondTextBox.Location = New System.Drawing.Point(12, 112)
        Me.SecondTextBox.Name = "SecondTextBox"
        Me.SecondTextBox.Size = New System.Drawing.Size(360, 20)
        Me.SecondTextBox.TabIndex = 1
        Me.OkButton.Location = New System.Drawing.Point(292, 142)
        Me.OkButton.Name = "OkButton"
        Me.OkButton.Size = New System.Drawing.Size(80, 23)
        Me.OkButton.TabIndex = 2
        Me.OkButton.Text = "&OK"
        Me.ClientSize = New System.Drawing.Size(384, 176)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.FirstLabel, Me.FirstTextBox, Me.SecondLabel, Me.SecondTextBox, Me.OkButton})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DualInputDialog"
        Me.ResumeLayout(False)
    End Sub
#End Region
End Class
End Namespace
