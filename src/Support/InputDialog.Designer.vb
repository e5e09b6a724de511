Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class InputDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
    Public ToolTips As System.Windows.Forms.ToolTip
    Friend WithEvents FileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents MethodList As System.Windows.Forms.ComboBox
    Friend WithEvents FirstInput As System.Windows.Forms.TextBox
    Friend WithEvents SecondInput As System.Windows.Forms.TextBox
    Friend WithEvents ThirdInput As System.Windows.Forms.TextBox
    Friend WithEvents FirstLabelText As System.Windows.Forms.Label
    Friend WithEvents SecondLabelText As System.Windows.Forms.Label
    Friend WithEvents ThirdLabelText As System.Windows.Forms.Label
    Friend WithEvents SingleLabel As System.Windows.Forms.Label
    Friend WithEvents CaptionLabel As System.Windows.Forms.Label
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents RightOption As System.Windows.Forms.RadioButton
    Friend WithEvents LeftOption As System.Windows.Forms.RadioButton

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ToolTips = New System.Windows.Forms.ToolTip(Me.components)
        Me.FileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.CaptionLabel = New System.Windows.Forms.Label()
        Me.MethodList = New System.Windows.Forms.ComboBox()
        Me.FirstLabelText = New System.Windows.Forms.Label()
        Me.FirstInput = New System.Windows.Forms.TextBox()
        Me.SecondLabelText = New System.Windows.Forms.Label()
        Me.SecondInput = New System.Windows.Forms.TextBox()
        Me.ThirdLabelText = New System.Windows.Forms.Label()
        Me.ThirdInput = New System.Windows.Forms.TextBox()
        Me.SingleLabel = New System.Windows.Forms.Label()
        Me.LeftOption = New System.Windows.Forms.RadioButton()
        Me.RightOption = New System.Windows.Forms.RadioButton()
        Me.OkButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        Me.CaptionLabel.Location = New System.Drawing.Point(12, 12)
        Me.CaptionLabel.Name = "CaptionLabel"
        Me.CaptionLabel.Size = New System.Drawing.Size(360, 20)
        Me.CaptionLabel.Text = ""
        Me.MethodList.Location = New System.Drawing.Point(12, 36)
        Me.MethodList.Name = "MethodList"
        Me.MethodList.Size = New System.Drawing.Size(360, 21)
        Me.MethodList.TabIndex = 0
        Me.FirstLabelText.Location = New System.Drawing.Point(12, 66)
        Me.FirstLabelText.Name = "FirstLabelText"
        Me.FirstLabelText.Size = New System.Drawing.Size(180, 20)
        Me.FirstLabelText.Text = ""
        Me.FirstInput.Location = New System.Drawing.Point(196, 64)
        Me.FirstInput.Name = "FirstInput"
        Me.FirstInput.Size = New System.Drawing.Size(176, 20)
        Me.FirstInput.TabIndex = 1
        Me.SecondLabelText.Location = New System.Drawing.Point(12, 94)
        Me.SecondLabelText.Name = "SecondLabelText"
        Me.SecondLabelText.Size = New System.Drawing.Size(180, 20)
        Me.SecondLabelText.Text = ""
        Me.SecondInput.Location = New System.Drawing.Point(196, 92)
        Me.SecondInput.Name = "SecondInput"
        Me.SecondInput.Size = New System.Drawing.Size(176, 20)
        Me.SecondInput.TabIndex = 2
        Me.ThirdLabelText.Location = New System.Drawing.Point(12, 122)
        Me.ThirdLabelText.Name = "ThirdLabelText"
        Me.ThirdLabelText.Size = New System.Drawing.Size(180, 20)
        Me.ThirdLabelText.Text = ""
        Me.ThirdInput.Location = New System.Drawing.Point(196, 120)
        Me.ThirdInput.Name = "ThirdInput"
        Me.ThirdInput.Size = New System.Drawing.Size(176, 20)
        Me.ThirdInput.TabIndex = 3
        Me.SingleLabel.Location = New System.Drawing.Point(12, 150)
        Me.SingleLabel.Name = "SingleLabel"
        Me.SingleLabel.Size = New System.Drawing.Size(360, 20)
        Me.SingleLabel.Text = ""
        Me.LeftOption.Location = New System.Drawing.Point(12, 174)
        Me.LeftOption.Name = "LeftOption"
        Me.LeftOption.Size = New System.Drawing.Size(100, 22)
        Me.LeftOption.TabIndex = 4
        Me.LeftOption.Text = "Left"
        Me.RightOption.Location = New System.Drawing.Point(120, 174)
        Me.RightOption.Name = "RightOption"
        Me.RightOption.Size = New System.Drawing.Size(100, 22)
        Me.RightOption.TabIndex = 5
        Me.RightOption.Text = "Right"
        Me.OkButton.Location = New System.Drawing.Point(292, 204)
        Me.OkButton.Name = "OkButton"
        Me.OkButton.Size = New System.Drawing.Size(80, 23)
        Me.OkButton.TabIndex = 6
        Me.OkButton.Text = "&OK"
        Me.OkButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.ClientSize = New System.Drawing.Size(384, 240)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.CaptionLabel, Me.MethodList, Me.FirstLabelText, Me.FirstInput, Me.SecondLabelText, Me.SecondInput, Me.ThirdLabelText, Me.ThirdInput, Me.SingleLabel, Me.LeftOption, Me.RightOption, Me.OkButton})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "InputDialog"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
End Namespace
