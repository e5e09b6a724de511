Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ComboPromptForm
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    Friend WithEvents CmdOK As System.Windows.Forms.Button
    Friend WithEvents Lab1 As System.Windows.Forms.Label
    Friend WithEvents Lab2 As System.Windows.Forms.Label
    Friend WithEvents Cmb1 As System.Windows.Forms.ComboBox
    Friend WithEvents Cmb2 As System.Windows.Forms.ComboBox

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Lab1 = New System.Windows.Forms.Label()
        Me.Cmb1 = New System.Windows.Forms.ComboBox()
        Me.Lab2 = New System.Windows.Forms.Label()
        Me.Cmb2 = New System.Windows.Forms.ComboBox()
        Me.CmdOK = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        Me.Lab1.Location = New System.Drawing.Point(12, 12)
        Me.Lab1.Name = "Lab1"
        Me.Lab1.Size = New System.Drawing.Size(360, 20)
        Me.Cmb1.Location = New System.Drawing.Point(12, 34)
        Me.Cmb1.Name = "Cmb1"
        Me.Cmb1.Size = New System.Drawing.Size(360, 21)
        Me.Cmb1.TabIndex = 0
        Me.Lab2.Location = New System.Drawing.Point(12, 62)
        Me.Lab2.Name = "Lab2"
        Me.Lab2.Size = New System.Drawing.Size(360, 20)
        Me.Cmb2.Location = New System.Drawing.Point(12, 84)
        Me.Cmb2.Name = "Cmb2"
        Me.Cmb2.Size = New System.Drawing.Size(360, 21)
        Me.Cmb2.TabIndex = 1
        Me.CmdOK.Location = New System.Drawing.Point(292, 114)
        Me.CmdOK.Name = "CmdOK"
        Me.CmdOK.Size = New System.Drawing.Size(80, 23)
        Me.CmdOK.TabIndex = 2
        Me.CmdOK.Text = "&OK"
        Me.CmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.ClientSize = New System.Drawing.Size(384, 148)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Lab1, Me.Cmb1, Me.Lab2, Me.Cmb2, Me.CmdOK})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ComboPromptForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
End Namespace
