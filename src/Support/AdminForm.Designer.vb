Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AdminForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
    Friend WithEvents ListDomain As System.Windows.Forms.ListBox
    Friend WithEvents ListSubtype As System.Windows.Forms.ListBox
    Friend WithEvents MainTabControl As System.Windows.Forms.TabControl
    Friend WithEvents FirstTab As System.Windows.Forms.TabPage
    Friend WithEvents SecondTab As System.Windows.Forms.TabPage
    Friend WithEvents ThirdTab As System.Windows.Forms.TabPage
    Friend WithEvents AttributeGrid As System.Windows.Forms.DataGridView
    Friend WithEvents SecondButton As System.Windows.Forms.Button
    Friend WithEvents FirstButton As System.Windows.Forms.Button
    Friend WithEvents PasteToSelectedButton As System.Windows.Forms.Button
    Friend WithEvents SourceComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents VerTargetComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents TargetComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents VerSourceComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents VerTargetLabel As System.Windows.Forms.Label
    Friend WithEvents FourthLabel As System.Windows.Forms.Label
    Friend WithEvents VerSourceLabel As System.Windows.Forms.Label
    Friend WithEvents FirstLabel As System.Windows.Forms.Label
    Friend WithEvents FourthButton As System.Windows.Forms.Button
    Friend WithEvents SecondLabel As System.Windows.Forms.Label
    Friend WithEvents AdminGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents FifthButton As System.Windows.Forms.Button
    Friend WithEvents SixthLabel As System.Windows.Forms.Label
    Friend WithEvents FifthLabel As System.Windows.Forms.Label
    Friend WithEvents ThirdLabel As System.Windows.Forms.Label
    Friend WithEvents OpWhat1RadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents OpWhat0RadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents AllowCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents PassTextBox As System.Windows.Forms.TextBox
    Friend WithEvents NewPassTextBox As System.Windows.Forms.TextBox
    Friend WithEvents OldPassTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ItemList As System.Windows.Forms.ListBox
    Friend WithEvents FirstColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FourthColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SecondColumn As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents ThirdColumn As System.Windows.Forms.DataGridViewTextBoxColumn

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.MainTabControl = New System.Windows.Forms.TabControl()
        Me.FirstTab = New System.Windows.Forms.TabPage()
        Me.SecondTab = New System.Windows.Forms.TabPage()
        Me.ThirdTab = New System.Windows.Forms.TabPage()
        Me.FirstColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FourthColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SecondColumn = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.ThirdColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.AttributeGrid = New System.Windows.Forms.DataGridView()
        Me.ListDomain = New System.Windows.Forms.ListBox()
        Me.ListSubtype = New System.Windows.Forms.ListBox()
        Me.PasteToSelectedButton = New System.Windows.Forms.Button()
        Me.FirstButton = New System.Windows.Forms.Button()
        Me.SecondButton = New System.Windows.Forms.Button()
        Me.FirstLabel = New System.Windows.Forms.Label()
        Me.SourceComboBox = New System.Windows.Forms.ComboBox()
        Me.SecondLabel = New System.Windows.Forms.Label()
        Me.TargetComboBox = New System.Windows.Forms.ComboBox()
        Me.VerSourceLabel = New System.Windows.Forms.Label()
        Me.VerSourceComboBox = New System.Windows.Forms.ComboBox()
        Me.VerTargetLabel = New System.Windows.Forms.Label()
        Me.VerTargetComboBox = New System.Windows.Forms.ComboBox()
        Me.FourthLabel = New System.Windows.Forms.Label()
        Me.FourthButton = New System.Windows.Forms.Button()
        Me.AdminGroupBox = New System.Windows.Forms.GroupBox()
        Me.OpWhat0RadioButton = New System.Windows.Forms.RadioButton()
        Me.OpWhat1RadioButton = New System.Windows.Forms.RadioButton()
        Me.AllowCheckBox = New System.Windows.Forms.CheckBox()
        Me.ThirdLabel = New System.Windows.Forms.Label()
        Me.PassTextBox = New System.Windows.Forms.TextBox()
        Me.FifthLabel = New System.Windows.Forms.Label()
        Me.OldPassTextBox = New System.Windows.Forms.TextBox()
        Me.SixthLabel = New System.Windows.Forms.Label()
        Me.NewPassTextBox = New System.Windows.Forms.TextBox()
        Me.FifthButton = New System.Windows.Forms.Button()
        Me.ItemList = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        Me.MainTabControl.Location = New System.Drawing.Point(0, 0)
        Me.MainTabControl.Name = "MainTabControl"
        Me.MainTabControl.Size = New System.Drawing.Size(480, 360)
        Me.MainTabControl.TabIndex = 0
        Me.MainTabControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FirstTab.Location = New System.Drawing.Point(4, 22)
        Me.FirstTab.Name = "FirstTab"
        Me.FirstTab.Size = New System.Drawing.Size(472, 334)
        Me.FirstTab.TabIndex = 0
        Me.FirstTab.Text = "Attributes"
        Me.SecondTab.Location = New System.Drawing.Point(4, 22)
        Me.SecondTab.Name = "SecondTab"
        Me.SecondTab.Size = New System.Drawing.Size(472, 334)
        Me.SecondTab.TabIndex = 1
        Me.SecondTab.Text = "Layers"
        Me.ThirdTab.Location = New System.Drawing.Point(4, 22)
        Me.ThirdTab.Name = "ThirdTab"
        Me.ThirdTab.Size = New System.Drawing.Size(472, 334)
        Me.ThirdTab.TabIndex = 2
        Me.ThirdTab.Text = "Admin"
        Me.FirstColumn.HeaderText = "Source field"
        Me.FirstColumn.Name = "FirstColumn"
        Me.FirstColumn.ReadOnly = True
        Me.FourthColumn.HeaderText = "Target field"
        Me.FourthColumn.Name = "FourthColumn"
        Me.FourthColumn.ReadOnly = True
        Me.SecondColumn.HeaderText = "Copy"
        Me.SecondColumn.Name = "SecondColumn"
        Me.ThirdColumn.HeaderText = "Value"
        Me.ThirdColumn.Name = "ThirdColumn"
        Me.AttributeGrid.Location = New System.Drawing.Point(6, 6)
        Me.AttributeGrid.Name = "AttributeGrid"
        Me.AttributeGrid.Size = New System.Drawing.Size(330, 290)
        Me.AttributeGrid.TabIndex = 0
        Me.AttributeGrid.AllowUserToAddRows = False
        Me.AttributeGrid.RowHeadersVisible = False
        Me.AttributeGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.FirstColumn, Me.FourthColumn, Me.SecondColumn, Me.ThirdColumn})
        Me.ListDomain.Location = New System.Drawing.Point(342, 6)
        Me.ListDomain.Name = "ListDomain"
        Me.ListDomain.Size = New System.Drawing.Size(124, 134)
        Me.ListDomain.TabIndex = 1
        Me.ListSubtype.Location = New System.Drawing.Point(342, 146)
        Me.ListSubtype.Name = "ListSubtype"
        Me.ListSubtype.Size = New System.Drawing.Size(124, 150)
        Me.ListSubtype.TabIndex = 2
        Me.PasteToSelectedButton.Location = New System.Drawing.Point(6, 302)
        Me.PasteToSelectedButton.Name = "PasteToSelectedButton"
        Me.PasteToSelectedButton.Size = New System.Drawing.Size(130, 23)
        Me.PasteToSelectedButton.TabIndex = 3
        Me.PasteToSelectedButton.Text = "Paste to selected"
        Me.FirstButton.Location = New System.Drawing.Point(142, 302)
        Me.FirstButton.Name = "FirstButton"
        Me.FirstButton.Size = New System.Drawing.Size(95, 23)
        Me.FirstButton.TabIndex = 4
        Me.FirstButton.Text = "FirstButton"
        Me.SecondButton.Location = New System.Drawing.Point(241, 302)
        Me.SecondButton.Name = "SecondButton"
        Me.SecondButton.Size = New System.Drawing.Size(95, 23)
        Me.SecondButton.TabIndex = 5
        Me.SecondButton.Text = "SecondButton"
        Me.FirstLabel.Location = New System.Drawing.Point(6, 10)
        Me.FirstLabel.Name = "FirstLabel"
        Me.FirstLabel.Size = New System.Drawing.Size(110, 20)
        Me.FirstLabel.Text = "Source"
        Me.SourceComboBox.Location = New System.Drawing.Point(120, 6)
        Me.SourceComboBox.Name = "SourceComboBox"
        Me.SourceComboBox.Size = New System.Drawing.Size(340, 21)
        Me.SourceComboBox.TabIndex = 0
        Me.SecondLabel.Location = New System.Drawing.Point(6, 40)
        Me.SecondLabel.Name = "SecondLabel"
        Me.SecondLabel.Size = New System.Drawing.Size(110, 20)
        Me.SecondLabel.Text = "Target"
        Me.TargetComboBox.Location = New System.Drawing.Point(120, 36)
        Me.TargetComboBox.Name = "TargetComboBox"
        Me.TargetComboBox.Size = New System.Drawing.Size(340, 21)
        Me.TargetComboBox.TabIndex = 1
        Me.VerSourceLabel.Location = New System.Drawing.Point(6, 70)
        Me.VerSourceLabel.Name = "VerSourceLabel"
        Me.VerSourceLabel.Size = New System.Drawing.Size(110, 20)
        Me.VerSourceLabel.Text = "Source version"
        Me.VerSourceComboBox.Location = New System.Drawing.Point(120, 66)
        Me.VerSourceComboBox.Name = "VerSourceComboBox"
        Me.VerSourceComboBox.Size = New System.Drawing.Size(340, 21)
        Me.VerSourceComboBox.TabIndex = 2
        Me.VerTargetLabel.Location = New System.Drawing.Point(6, 100)
        Me.VerTargetLabel.Name = "VerTargetLabel"
        Me.VerTargetLabel.Size = New System.Drawing.Size(110, 20)
        Me.VerTargetLabel.Text = "Target version"
        Me.VerTargetComboBox.Location = New System.Drawing.Point(120, 96)
        Me.VerTargetComboBox.Name = "VerTargetComboBox"
        Me.VerTargetComboBox.Size = New System.Drawing.Size(340, 21)
        Me.VerTargetComboBox.TabIndex = 3
        Me.FourthLabel.Location = New System.Drawing.Point(6, 132)
        Me.FourthLabel.Name = "FourthLabel"
        Me.FourthLabel.Size = New System.Drawing.Size(340, 20)
        Me.FourthLabel.Text = ""
        Me.FourthButton.Location = New System.Drawing.Point(360, 128)
        Me.FourthButton.Name = "FourthButton"
        Me.FourthButton.Size = New System.Drawing.Size(100, 23)
        Me.FourthButton.TabIndex = 4
        Me.FourthButton.Text = "FourthButton"
        Me.AdminGroupBox.Location = New System.Drawing.Point(6, 6)
        Me.AdminGroupBox.Name = "AdminGroupBox"
        Me.AdminGroupBox.Size = New System.Drawing.Size(300, 290)
        Me.AdminGroupBox.TabIndex = 0
        Me.AdminGroupBox.Text = "Admin"
        Me.OpWhat0RadioButton.Location = New System.Drawing.Point(12, 20)
        Me.OpWhat0RadioButton.Name = "OpWhat0RadioButton"
        Me.OpWhat0RadioButton.Size = New System.Drawing.Size(130, 22)
        Me.OpWhat0RadioButton.TabIndex = 0
        Me.OpWhat0RadioButton.Text = "OpWhat0"
        Me.OpWhat0RadioButton.Checked = True
        Me.OpWhat1RadioButton.Location = New System.Drawing.Point(150, 20)
        Me.OpWhat1RadioButton.Name = "OpWhat1RadioButton"
        Me.OpWhat1RadioButton.Size = New System.Drawing.Size(130, 22)
        Me.OpWhat1RadioButton.TabIndex = 1
        Me.OpWhat1RadioButton.Text = "OpWhat1"
        Me.AllowCheckBox.Location = New System.Drawing.Point(12, 48)
        Me.AllowCheckBox.Name = "AllowCheckBox"
        Me.AllowCheckBox.Size = New System.Drawing.Size(270, 22)
        Me.AllowCheckBox.TabIndex = 2
        Me.AllowCheckBox.Text = "Allow"
        Me.ThirdLabel.Location = New System.Drawing.Point(12, 80)
        Me.ThirdLabel.Name = "ThirdLabel"
        Me.ThirdLabel.Size = New System.Drawing.Size(110, 20)
        Me.ThirdLabel.Text = "Password"
        Me.PassTextBox.Location = New System.Drawing.Point(126, 78)
        Me.PassTextBox.Name = "PassTextBox"
        Me.PassTextBox.Size = New System.Drawing.Size(160, 20)
        Me.PassTextBox.TabIndex = 3
        Me.PassTextBox.PasswordChar = "*"c
        Me.FifthLabel.Location = New System.Drawing.Point(12, 108)
        Me.FifthLabel.Name = "FifthLabel"
        Me.FifthLabel.Size = New System.Drawing.Size(110, 20)
        Me.FifthLabel.Text = "Old password"
        Me.OldPassTextBox.Location = New System.Drawing.Point(126, 106)
        Me.OldPassTextBox.Name = "OldPassTextBox"
        Me.OldPassTextBox.Size = New System.Drawing.Size(160, 20)
        Me.OldPassTextBox.TabIndex = 4
        Me.OldPassTextBox.PasswordChar = "*"c
        Me.SixthLabel.Location = New System.Drawing.Point(12, 136)
        Me.SixthLabel.Name = "SixthLabel"
        Me.SixthLabel.Size = New System.Drawing.Size(110, 20)
        Me.SixthLabel.Text = "New password"
        Me.NewPassTextBox.Location = New System.Drawing.Point(126, 134)
        Me.NewPassTextBox.Name = "NewPassTextBox"
        Me.NewPassTextBox.Size = New System.Drawing.Size(160, 20)
        Me.NewPassTextBox.TabIndex = 5
        Me.NewPassTextBox.PasswordChar = "*"c
        Me.FifthButton.Location = New System.Drawing.Point(186, 164)
        Me.FifthButton.Name = "FifthButton"
        Me.FifthButton.Size = New System.Drawing.Size(100, 23)
        Me.FifthButton.TabIndex = 6
        Me.FifthButton.Text = "FifthButton"
        Me.ItemList.Location = New System.Drawing.Point(312, 6)
        Me.ItemList.Name = "ItemList"
        Me.ItemList.Size = New System.Drawing.Size(154, 290)
        Me.ItemList.TabIndex = 1
        Me.MainTabControl.Controls.AddRange(New System.Windows.Forms.Control() {Me.FirstTab, Me.SecondTab, Me.ThirdTab})
        Me.FirstTab.Controls.AddRange(New System.Windows.Forms.Control() {Me.AttributeGrid, Me.ListDomain, Me.ListSubtype, Me.PasteToSelectedButton, Me.FirstButton, Me.SecondButton})
        Me.SecondTab.Controls.AddRange(New System.Windows.Forms.Control() {Me.FirstLabel, Me.SourceComboBox, Me.SecondLabel, Me.TargetComboBox, Me.VerSourceLabel, Me.VerSourceComboBox, Me.VerTargetLabel, Me.VerTargetComboBox, Me.FourthLabel, Me.FourthButton})
        Me.ThirdTab.Controls.AddRange(New System.Windows.Forms.Control() {Me.AdminGroupBox, Me.ItemList})
        Me.AdminGroupBox.Controls.AddRange(New System.Windows.Forms.Control() {Me.OpWhat0RadioButton, Me.OpWhat1RadioButton, Me.AllowCheckBox, Me.ThirdLabel, Me.PassTextBox, Me.FifthLabel, Me.OldPassTextBox, Me.SixthLabel, Me.NewPassTextBox, Me.FifthButton})
        Me.ClientSize = New System.Drawing.Size(480, 360)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.MainTabControl})
        Me.MinimumSize = New System.Drawing.Size(496, 398)
        Me.Name = "AdminForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
End Namespace
