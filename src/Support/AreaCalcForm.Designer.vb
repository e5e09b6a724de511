Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AreaCalcForm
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
	Friend WithEvents EdgeGroup As System.Windows.Forms.GroupBox
	Friend WithEvents LeftOption As System.Windows.Forms.RadioButton
	Friend WithEvents AreaGroup As System.Windows.Forms.GroupBox
	Friend WithEvents PercentOption As System.Windows.Forms.RadioButton
	Friend WithEvents AreaOption As System.Windows.Forms.RadioButton
	Friend WithEvents BottomOption As System.Windows.Forms.RadioButton
	Friend WithEvents RightOption As System.Windows.Forms.RadioButton
	Friend WithEvents TopOption As System.Windows.Forms.RadioButton
	Friend WithEvents FirstLabel As System.Windows.Forms.Label
	Friend WithEvents SecondLabel As System.Windows.Forms.Label
	Friend WithEvents ThirdLabel As System.Windows.Forms.Label
	Friend WithEvents ToleranceLabel As System.Windows.Forms.Label
	Friend WithEvents FifthLabel As System.Windows.Forms.Label
	Friend WithEvents UnitsCombo As System.Windows.Forms.ComboBox
	Friend WithEvents TotalAreaLabel As System.Windows.Forms.Label
	Friend WithEvents UnitsLabel As System.Windows.Forms.Label
	Friend WithEvents RequiredTextBox As System.Windows.Forms.TextBox
	Friend WithEvents PrecisionTextBox As System.Windows.Forms.TextBox

	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.EdgeGroup = New System.Windows.Forms.GroupBox()
		Me.LeftOption = New System.Windows.Forms.RadioButton()
		Me.RightOption = New System.Windows.Forms.RadioButton()
		Me.BottomOption = New System.Windows.Forms.RadioButton()
		Me.TopOption = New System.Windows.Forms.RadioButton()
		Me.AreaGroup = New System.Windows.Forms.GroupBox()
		Me.AreaOption = New System.Windows.Forms.RadioButton()
		Me.PercentOption = New System.Windows.Forms.RadioButton()
		Me.FirstLabel = New System.Windows.Forms.Label()
		Me.TotalAreaLabel = New System.Windows.Forms.Label()
		Me.SecondLabel = New System.Windows.Forms.Label()
		Me.RequiredTextBox = New System.Windows.Forms.TextBox()
		Me.ToleranceLabel = New System.Windows.Forms.Label()
		Me.PrecisionTextBox = New System.Windows.Forms.TextBox()
		Me.ThirdLabel = New System.Windows.Forms.Label()
		Me.UnitsCombo = New System.Windows.Forms.ComboBox()
		Me.FifthLabel = New System.Windows.Forms.Label()
		Me.UnitsLabel = New System.Windows.Forms.Label()
		Me.SuspendLayout()
		Me.EdgeGroup.Location = New System.Drawing.Point(12, 12)
		Me.EdgeGroup.Name = "EdgeGroup"
		Me.EdgeGroup.Size = New System.Drawing.Size(170, 120)
		Me.EdgeGroup.Text = "Edge"
		Me.LeftOption.Location = New System.Drawing.Point(12, 20)
		Me.LeftOption.Name = "LeftOption"
		Me.LeftOption.Size = New System.Drawing.Size(150, 22)
		Me.LeftOption.TabIndex = 0
		Me.LeftOption.Text = "Left"
		Me.LeftOption.Checked = True
		Me.RightOption.Location = New System.Drawing.Point(12, 44)
		Me.RightOption.Name = "RightOption"
		Me.RightOption.Size = New System.Drawing.Size(150, 22)
		Me.RightOption.TabIndex = 1
		Me.RightOption.Text = "Right"
		Me.BottomOption.Location = New System.Drawing.Point(12, 68)
		Me.BottomOption.Name = "BottomOption"
		Me.BottomOption.Size = New System.Drawing.Size(150, 22)
		Me.BottomOption.TabIndex = 2
		Me.BottomOption.Text = "Bottom"
		Me.TopOption.Location = New System.Drawing.Point(12, 92)
		Me.TopOption.Name = "TopOption"
		Me.TopOption.Size = New System.Drawing.Size(150, 22)
		Me.TopOption.TabIndex = 3
		Me.TopOption.Text = "Top"
		Me.AreaGroup.Location = New System.Drawing.Point(192, 12)
		Me.AreaGroup.Name = "AreaGroup"
		Me.AreaGroup.Size = New System.Drawing.Size(170, 120)
		Me.AreaGroup.Text = "Area"
		Me.AreaOption.Location = New System.Drawing.Point(12, 20)
		Me.AreaOption.Name = "AreaOption"
		Me.AreaOption.Size = New System.Drawing.Size(150, 22)
		Me.AreaOption.TabIndex = 0
		Me.AreaOption.Text = "Area"
		Me.AreaOption.Checked = True
		Me.PercentOption.Location = New System.Drawing.Point(12, 44)
		Me.PercentOption.Name = "PercentOption"
		Me.PercentOption.Size = New System.Drawing.Size(150, 22)
		Me.PercentOption.TabIndex = 1
		Me.PercentOption.Text = "Percent"
		Me.FirstLabel.Location = New System.Drawing.Point(12, 144)
		Me.FirstLabel.Name = "FirstLabel"
		Me.FirstLabel.Size = New System.Drawing.Size(120, 20)
		Me.FirstLabel.Text = "Total area"
		Me.TotalAreaLabel.Location = New System.Drawing.Point(140, 144)
		Me.TotalAreaLabel.Name = "TotalAreaLabel"
		Me.TotalAreaLabel.Size = New System.Drawing.Size(222, 20)
		Me.TotalAreaLabel.Text = ""
		Me.SecondLabel.Location = New System.Drawing.Point(12, 172)
		Me.SecondLabel.Name = "SecondLabel"
		Me.SecondLabel.Size = New System.Drawing.Size(120, 20)
		Me.SecondLabel.Text = "Required"
		Me.RequiredTextBox.Location = New System.Drawing.Point(140, 170)
		Me.RequiredTextBox.Name = "RequiredTextBox"
		Me.RequiredTextBox.Size = New System.Drawing.Size(222, 20)
		Me.RequiredTextBox.TabIndex = 2
		Me.ToleranceLabel.Location = New System.Drawing.Point(12, 200)
		Me.ToleranceLabel.Name = "ToleranceLabel"
		Me.ToleranceLabel.Size = New System.Drawing.Size(120, 20)
		Me.ToleranceLabel.Text = "Tolerance"
		Me.PrecisionTextBox.Location = New System.Drawing.Point(140, 198)
		Me.PrecisionTextBox.Name = "PrecisionTextBox"
		Me.PrecisionTextBox.Size = New System.Drawing.Size(222, 20)
		Me.PrecisionTextBox.TabIndex = 3
		Me.ThirdLabel.Location = New System.Drawing.Point(12, 228)
		Me.ThirdLabel.Name = "ThirdLabel"
		Me.ThirdLabel.Size = New System.Drawing.Size(120, 20)
		Me.ThirdLabel.Text = "Units"
		Me.UnitsCombo.Location = New System.Drawing.Point(140, 226)
		Me.UnitsCombo.Name = "UnitsCombo"
		Me.UnitsCombo.Size = New System.Drawing.Size(222, 21)
		Me.UnitsCombo.TabIndex = 4
		Me.FifthLabel.Location = New System.Drawing.Point(12, 256)
		Me.FifthLabel.Name = "FifthLabel"
		Me.FifthLabel.Size = New System.Drawing.Size(120, 20)
		Me.FifthLabel.Text = "Units"
		Me.UnitsLabel.Location = New System.Drawing.Point(140, 256)
		Me.UnitsLabel.Name = "UnitsLabel"
		Me.UnitsLabel.Size = New System.Drawing.Size(222, 20)
		Me.UnitsLabel.Text = ""
		Me.EdgeGroup.Controls.AddRange(New System.Windows.Forms.Control() {Me.LeftOption, Me.RightOption, Me.BottomOption, Me.TopOption})
		Me.AreaGroup.Controls.AddRange(New System.Windows.Forms.Control() {Me.AreaOption, Me.PercentOption})
		Me.ClientSize = New System.Drawing.Size(374, 288)
		Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.EdgeGroup, Me.AreaGroup, Me.FirstLabel, Me.TotalAreaLabel, Me.SecondLabel, Me.RequiredTextBox, Me.ToleranceLabel, Me.PrecisionTextBox, Me.ThirdLabel, Me.UnitsCombo, Me.FifthLabel, Me.UnitsLabel})
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
		Me.ShowInTaskbar = False
		Me.Name = "AreaCalcForm"
		Me.ResumeLayout(False)
		Me.PerformLayout()
	End Sub
End Class
End Namespace
