Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class FileOpenForm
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
    Public _infoToolTip As System.Windows.Forms.ToolTip
    Public WithEvents LogoPicture As System.Windows.Forms.PictureBox
    Public WithEvents ActionButton As System.Windows.Forms.Button
    Public WithEvents OptionsGroup As System.Windows.Forms.GroupBox
    Friend WithEvents FileDialog As System.Windows.Forms.OpenFileDialog

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me._infoToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.FileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.LogoPicture = New System.Windows.Forms.PictureBox()
        Me.OptionsGroup = New System.Windows.Forms.GroupBox()
        Me.ActionButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        Me.LogoPicture.Location = New System.Drawing.Point(12, 12)
        Me.LogoPicture.Name = "LogoPicture"
        Me.LogoPicture.Size = New System.Drawing.Size(64, 64)
        Me.LogoPicture.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.OptionsGroup.Location = New System.Drawing.Point(88, 12)
        Me.OptionsGroup.Name = "OptionsGroup"
        Me.OptionsGroup.Size = New System.Drawing.Size(284, 100)
        Me.OptionsGroup.Text = "Options"
        Me.ActionButton.Location = New System.Drawing.Point(292, 120)
        Me.ActionButton.Name = "ActionButton"
        Me.ActionButton.Size = New System.Drawing.Size(80, 23)
        Me.ActionButton.TabIndex = 0
        Me.ActionButton.Text = "Open..."
        Me.ClientSize = New System.Drawing.Size(384, 155)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.LogoPicture, Me.OptionsGroup, Me.ActionButton})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FileOpenForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
#End Region
End Class
End Namespace
