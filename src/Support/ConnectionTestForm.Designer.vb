Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConnectionTestForm
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub
    Public WithEvents LogoPicture As System.Windows.Forms.PictureBox
    Public WithEvents TestButton As System.Windows.Forms.Button
    Public WithEvents SettingsGroup As System.Windows.Forms.GroupBox
    Public WithEvents ResetButton As System.Windows.Forms.Button
    Friend WithEvents UdpPortLabel2 As System.Windows.Forms.Label
    Friend WithEvents TcpPortLabel2 As System.Windows.Forms.Label
    Friend WithEvents ServerLabel2 As System.Windows.Forms.Label
    Friend WithEvents TcpPortTextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents UdpPortTextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents ServerTextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents ExportDialog2 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents ButtonPanel As System.Windows.Forms.Panel
    Friend WithEvents TitleLabel As System.Windows.Forms.Label
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents ResultLabel As System.Windows.Forms.Label
    Public WithEvents CancelButton As System.Windows.Forms.Button
    Public WithEvents OkButton As System.Windows.Forms.Button
    Private components As System.ComponentModel.IContainer


    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ExportDialog2 = New System.Windows.Forms.SaveFileDialog()
        Me.LogoPicture = New System.Windows.Forms.PictureBox()
        Me.TitleLabel = New System.Windows.Forms.Label()
        Me.DescriptionLabel = New System.Windows.Forms.Label()
        Me.SettingsGroup = New System.Windows.Forms.GroupBox()
        Me.ServerLabel2 = New System.Windows.Forms.Label()
        Me.ServerTextBox2 = New System.Windows.Forms.TextBox()
        Me.TcpPortLabel2 = New System.Windows.Forms.Label()
        Me.TcpPortTextBox2 = New System.Windows.Forms.TextBox()
        Me.UdpPortLabel2 = New System.Windows.Forms.Label()
        Me.UdpPortTextBox2 = New System.Windows.Forms.TextBox()
        Me.TestButton = New System.Windows.Forms.Button()
        Me.ResetButton = New System.Windows.Forms.Button()
        Me.ResultLabel = New System.Windows.Forms.Label()
        Me.ButtonPanel = New System.Windows.Forms.Panel()
        Me.OkButton = New System.Windows.Forms.Button()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        Me.LogoPicture.Location = New System.Drawing.Point(12, 12)
        Me.LogoPicture.Name = "LogoPicture"
        Me.LogoPicture.Size = New System.Drawing.Size(64, 64)
        Me.LogoPicture.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TitleLabel.Location = New System.Drawing.Point(88, 12)
        Me.TitleLabel.Name = "TitleLabel"
        Me.TitleLabel.Size = New System.Drawing.Size(300, 20)
        Me.TitleLabel.Text = "TitleLabel"
        Me.DescriptionLabel.Location = New System.Drawing.Point(88, 36)
        Me.DescriptionLabel.Name = "DescriptionLabel"
        Me.DescriptionLabel.Size = New System.Drawing.Size(300, 40)
        Me.DescriptionLabel.Text = "DescriptionLabel"
        Me.SettingsGroup.Location = New System.Drawing.Point(12, 84)
        Me.SettingsGroup.Name = "SettingsGroup"
        Me.SettingsGroup.Size = New System.Drawing.Size(376, 110)
        Me.SettingsGroup.Text = "Settings"
        Me.ServerLabel2.Location = New System.Drawing.Point(12, 22)
        Me.ServerLabel2.Name = "ServerLabel2"
        Me.ServerLabel2.Size = New System.Drawing.Size(110, 20)
        Me.ServerLabel2.Text = "Server"
        Me.ServerTextBox2.Location = New System.Drawing.Point(126, 20)
        Me.ServerTextBox2.Name = "ServerTextBox2"
        Me.ServerTextBox2.Size = New System.Drawing.Size(238, 20)
        Me.ServerTextBox2.TabIndex = 0
        Me.TcpPortLabel2.Location = New System.Drawing.Point(12, 50)
        Me.TcpPortLabel2.Name = "TcpPortLabel2"
        Me.TcpPortLabel2.Size = New System.Drawing.Size(110, 20)
        Me.TcpPortLabel2.Text = "TCP port"
        Me.TcpPortTextBox2.Location = New System.Drawing.Point(126, 48)
        Me.TcpPortTextBox2.Name = "TcpPortTextBox2"
        Me.TcpPortTextBox2.Size = New System.Drawing.Size(238, 20)
        Me.TcpPortTextBox2.TabIndex = 1
        Me.UdpPortLabel2.Location = New System.Drawing.Point(12, 78)
        Me.UdpPortLabel2.Name = "UdpPortLabel2"
        Me.UdpPortLabel2.Size = New System.Drawing.Size(110, 20)
        Me.UdpPortLabel2.Text = "UDP port"
        Me.UdpPortTextBox2.Location = New System.Drawing.Point(126, 76)
        Me.UdpPortTextBox2.Name = "UdpPortTextBox2"
        Me.UdpPortTextBox2.Size = New System.Drawing.Size(238, 20)
        Me.UdpPortTextBox2.TabIndex = 2
        Me.TestButton.Location = New System.Drawing.Point(12, 202)
        Me.TestButton.Name = "TestButton"
        Me.TestButton.Size = New System.Drawing.Size(80, 23)
        Me.TestButton.TabIndex = 1
        Me.TestButton.Text = "Test"
        Me.ResetButton.Location = New System.Drawing.Point(98, 202)
        Me.ResetButton.Name = "ResetButton"
        Me.ResetButton.Size = New System.Drawing.Size(80, 23)
        Me.ResetButton.TabIndex = 2
        Me.ResetButton.Text = "Reset"
        Me.ResultLabel.Location = New System.Drawing.Point(184, 206)
        Me.ResultLabel.Name = "ResultLabel"
        Me.ResultLabel.Size = New System.Drawing.Size(204, 20)
        Me.ResultLabel.Text = ""
        Me.ButtonPanel.Location = New System.Drawing.Point(0, 236)
        Me.ButtonPanel.Name = "ButtonPanel"
        Me.ButtonPanel.Size = New System.Drawing.Size(400, 36)
        Me.OkButton.Location = New System.Drawing.Point(222, 6)
        Me.OkButton.Name = "OkButton"
        Me.OkButton.Size = New System.Drawing.Size(80, 23)
        Me.OkButton.TabIndex = 3
        Me.OkButton.Text = "&OK"
        Me.CancelButton.Location = New System.Drawing.Point(308, 6)
        Me.CancelButton.Name = "CancelButton"
        Me.CancelButton.Size = New System.Drawing.Size(80, 23)
        Me.CancelButton.TabIndex = 4
        Me.CancelButton.Text = "Cancel"
        Me.SettingsGroup.Controls.AddRange(New System.Windows.Forms.Control() {Me.ServerLabel2, Me.ServerTextBox2, Me.TcpPortLabel2, Me.TcpPortTextBox2, Me.UdpPortLabel2, Me.UdpPortTextBox2})
        Me.ButtonPanel.Controls.AddRange(New System.Windows.Forms.Control() {Me.OkButton, Me.CancelButton})
        Me.ClientSize = New System.Drawing.Size(400, 272)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.LogoPicture, Me.TitleLabel, Me.DescriptionLabel, Me.SettingsGroup, Me.TestButton, Me.ResetButton, Me.ResultLabel, Me.ButtonPanel})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ConnectionTestForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
End Namespace
