Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PromptDialog
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents PromptLabel As System.Windows.Forms.Label
    Public WithEvents ValueCombo As System.Windows.Forms.ComboBox
    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.OkButton = New System.Windows.Forms.Button
        Me.PromptLabel = New System.Windows.Forms.Label
        Me.ValueCombo = New System.Windows.Forms.ComboBox
        Me.SuspendLayout()
        '
        'OkButton
        '
        Me.OkButton.Location = New System.Drawing.Point(292, 80)
        Me.OkButton.Name = "OkButton"
        Me.OkButton.Size = New System.Drawing.Size(80, 21)
        Me.OkButton.TabIndex = 5
        Me.OkButton.Text = "&OK"
        '
        'PromptLabel
        '
        Me.PromptLabel.Location = New System.Drawing.Point(12, 16)
        Me.PromptLabel.Name = "PromptLabel"
        Me.PromptLabel.Size = New System.Drawing.Size(360, 56)
        Me.PromptLabel.TabIndex = 7
        Me.PromptLabel.Text = "Label1"
        '
        'ValueCombo
        '
        Me.ValueCombo.Location = New System.Drawing.Point(12, 80)
        Me.ValueCombo.Name = "ValueCombo"
        Me.ValueCombo.Size = New System.Drawing.Size(272, 21)
        Me.ValueCombo.TabIndex = 8
        Me.ValueCombo.Text = "cmb1"
        '
        'PromptDialog
        '
        Me.AcceptButton = Me.OkButton
        Me.ClientSize = New System.Drawing.Size(380, 109)
        Me.Controls.Add(Me.ValueCombo)
        Me.Controls.Add(Me.PromptLabel)
        Me.Controls.Add(Me.OkButton)
        Me.Name = "PromptDialog"
        Me.Text = "Form1"
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
