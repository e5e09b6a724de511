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
End Class
End Namespace
