Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class SaveMailForm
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
    Public WithEvents LogoPicture As System.Windows.Forms.PictureBox
    Public WithEvents SaveButton As System.Windows.Forms.Button
    Public WithEvents OptionsGroup As System.Windows.Forms.GroupBox
    Public WithEvents MailButton As System.Windows.Forms.Button
    Friend WithEvents ThirdLabel As System.Windows.Forms.Label
    Friend WithEvents SecondLabel As System.Windows.Forms.Label
    Friend WithEvents FirstLabel As System.Windows.Forms.Label
    Friend WithEvents Parameter1Box As System.Windows.Forms.TextBox
    Friend WithEvents Parameter2Box As System.Windows.Forms.TextBox
    Friend WithEvents Parameter0Box As System.Windows.Forms.TextBox
    Friend WithEvents SaveDialog As System.Windows.Forms.SaveFileDialog

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SaveDialog = New System.Windows.Forms.SaveFileDialog()
        Me.LogoPicture = New System.Windows.Forms.PictureBox()
        Me.OptionsGroup = New System.Windows.Forms.GroupBox()
        Me.FirstLabel = New System.Windows.Forms.Label()
        Me.Parameter0Box = New System.Windows.Forms.TextBox()
        Me.SecondLabel = New System.Windows.Forms.Label()
        Me.Parameter1Box = New System.Windows.Forms.TextBox()
        Me.ThirdLabel = New System.Windows.Forms.Label()
        Me.Parameter2Box = New System.Windows.Forms.TextBox()
        Me.SaveButton = New System.Windows.Forms.Button()
        Me.MailButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        Me.LogoPicture.Location = New System.Drawing.Point(12, 12)
        Me.LogoPicture.Name = "LogoPicture"
        Me.LogoPicture.Size = New System.Drawing.Size(64, 64)
        Me.LogoPicture.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.OptionsGroup.Location = New System.Drawing.Point(88, 12)
        Me.OptionsGroup.Name = "OptionsGroup"
        Me.OptionsGroup.Size = New System.Drawing.Size(284, 110)
        Me.OptionsGroup.Text = "Options"
        Me.FirstLabel.Location = New System.Drawing.Point(12, 22)
        Me.FirstLabel.Name = "FirstLabel"
        Me.FirstLabel.Size = New System.Drawing.Size(90, 20)
        Me.FirstLabel.Text = "FirstLabel"
        Me.Parameter0Box.Location = New System.Drawing.Point(106, 20)
        Me.Parameter0Box.Name = "Parameter0Box"
        Me.Parameter0Box.Size = New System.Drawing.Size(166, 20)
        Me.Parameter0Box.TabIndex = 0
        Me.SecondLabel.Location = New System.Drawing.Point(12, 50)
        Me.SecondLabel.Name = "SecondLabel"
        Me.SecondLabel.Size = New System.Drawing.Size(90, 20)
        Me.SecondLabel.Text = "SecondLabel"
        Me.Parameter1Box.Location = New System.Drawing.Point(106, 48)
        Me.Parameter1Box.Name = "Parameter1Box"
        Me.Parameter1Box.Size = New System.Drawing.Size(166, 20)
        Me.Parameter1Box.TabIndex = 1
        Me.ThirdLabel.Location = New System.Drawing.Point(12, 78)
        Me.ThirdLabel.Name = "ThirdLabel"
        Me.ThirdLabel.Size = New System.Drawing.Size(90, 20)
        Me.ThirdLabel.Text = "ThirdLabel"
        Me.Parameter2Box.Location = New System.Drawing.Point(106, 76)
        Me.Parameter2Box.Name = "Parameter2Box"
        Me.Parameter2Box.Size = New System.Drawing.Size(166, 20)
        Me.Parameter2Box.TabIndex = 2
        Me.SaveButton.Location = New System.Drawing.Point(206, 130)
        Me.SaveButton.Name = "SaveButton"
        Me.SaveButton.Size = New System.Drawing.Size(80, 23)
        Me.SaveButton.TabIndex = 1
        Me.SaveButton.Text = "Save..."
        Me.MailButton.Location = New System.Drawing.Point(292, 130)
        Me.MailButton.Name = "MailButton"
        Me.MailButton.Size = New System.Drawing.Size(80, 23)
        Me.MailButton.TabIndex = 2
        Me.MailButton.Text = "Mail"
        Me.OptionsGroup.Controls.AddRange(New System.Windows.Forms.Control() {Me.FirstLabel, Me.Parameter0Box, Me.SecondLabel, Me.Parameter1Box, Me.ThirdLabel, Me.Parameter2Box})
        Me.ClientSize = New System.Drawing.Size(384, 165)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.LogoPicture, Me.OptionsGroup, Me.SaveButton, Me.MailButton})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SaveMailForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
#End Region
End Class
End Namespace
