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

End Class
End Namespace
