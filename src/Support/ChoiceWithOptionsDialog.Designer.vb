Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class ChoiceWithOptionsDialog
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
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents PromptLabel As System.Windows.Forms.Label
    Public WithEvents ChoiceBox As System.Windows.Forms.ComboBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.PromptLabel = New System.Windows.Forms.Label
        Me.ChoiceBox = New System.Windows.Forms.ComboBox
        Me.OkButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        Me.PromptLabel.Location = New System.Drawing.Point(12, 12)
        Me.PromptLabel.Name = "PromptLabel"
        Me.PromptLabel.Size = New System.Drawing.Size(360, 56)
        Me.ChoiceBox.Location = New System.Drawing.Point(12, 76)
        Me.ChoiceBox.Name = "ChoiceBox"
        Me.ChoiceBox.Size = New System.Drawing.Size(272, 21)
        Me.ChoiceBox.TabIndex = 0
        Me.OkButton.Location = New System.Drawing.Point(292, 75)
        Me.OkButton.Name = "OkButton"
        Me.OkButton.Size = New System.Drawing.Size(80, 23)
        Me.OkButton.TabIndex = 1
        Me.OkButton.Text = "&OK"
        Me.ClientSize = New System.Drawing.Size(384, 110)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.PromptLabel, Me.ChoiceBox, Me.OkButton})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ChoiceWithOptionsDialog"
        Me.ResumeLayout(False)
    End Sub
#End Region
End Class
End Namespace
