Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TripleInputForm
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    Friend WithEvents FirstTextBox As System.Windows.Forms.TextBox
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents FirstLabel As System.Windows.Forms.Label
    Friend WithEvents SecondLabel As System.Windows.Forms.Label
    Friend WithEvents SecondTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ThirdLabel As System.Windows.Forms.Label
    Friend WithEvents ThirdTextBox As System.Windows.Forms.TextBox

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.FirstLabel = New System.Windows.Forms.Label
        Me.FirstTextBox = New System.Windows.Forms.TextBox
        Me.SecondLabel = New System.Windows.Forms.Label
        Me.SecondTextBox = New System.Windows.Forms.TextBox
        Me.ThirdLabel = New System.Windows.Forms.Label
        Me.ThirdTextBox = New System.Windows.Forms.TextBox
        Me.OkButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        Me.FirstLabel.Location = New System.Drawing.Point(12, 12)
        Me.FirstLabel.Name = "FirstLabel"
        Me.FirstLabel.Size = New System.Drawing.Size(360, 20)
        Me.FirstTextBox.Location = New System.Drawing.Point(12, 34)
        Me.FirstTextBox.Name = "FirstTextBox"
        Me.FirstTextBox.Size = New System.Drawing.Size(360, 20)
        Me.FirstTextBox.TabIndex = 0
        Me.SecondLabel.Location = New System.Drawing.Point(12, 62)
        Me.SecondLabel.Name = "SecondLabel"
        Me.SecondLabel.Size = New System.Drawing.Size(360, 20)
        Me.SecondTextBox.Location = New System.Drawing.Point(12, 84)
        Me.SecondTextBox.Name = "SecondTextBox"
        Me.SecondTextBox.Size = New System.Drawing.Size(360, 20)
        Me.SecondTextBox.TabIndex = 1
        Me.ThirdLabel.Location = New System.Drawing.Point(12, 112)
        Me.ThirdLabel.Name = "ThirdLabel"
        Me.ThirdLabel.Size = New System.Drawing.Size(360, 20)
        Me.ThirdTextBox.Location = New System.Drawing.Point(12, 134)
        Me.ThirdTextBox.Name = "ThirdTextBox"
        Me.ThirdTextBox.Size = New System.Drawing.Size(360, 20)
        Me.ThirdTextBox.TabIndex = 2
        Me.OkButton.Location = New System.Drawing.Point(292, 164)
        Me.OkButton.Name = "OkButton"
        Me.OkButton.Size = New System.Drawing.Size(80, 23)
        Me.OkButton.TabIndex = 3
        Me.OkButton.Text = "&OK"
        Me.OkButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.ClientSize = New System.Drawing.Size(384, 198)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.FirstLabel, Me.FirstTextBox, Me.SecondLabel, Me.SecondTextBox, Me.ThirdLabel, Me.ThirdTextBox, Me.OkButton})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "TripleInputForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
End Namespace
