Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SettingsForm
    Inherits System.Windows.Forms.Form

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
    Public WithEvents tabCon As System.Windows.Forms.TabControl
    Public WithEvents cmbNORTENIXTable As System.Windows.Forms.ComboBox
    Public WithEvents cmdNORTENIXCancel As System.Windows.Forms.Button
    Public WithEvents Button1 As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tabCon = New System.Windows.Forms.TabControl
        Me.cmbNORTENIXTable = New System.Windows.Forms.ComboBox
        Me.cmdNORTENIXCancel = New System.Windows.Forms.Button
        Me.Button1 = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'cmbNORTENIXTable: the same list as the tabs
        '
        Me.cmbNORTENIXTable.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbNORTENIXTable.Location = New System.Drawing.Point(8, 8)
        Me.cmbNORTENIXTable.Name = "cmbNORTENIXTable"
        Me.cmbNORTENIXTable.Size = New System.Drawing.Size(200, 21)
        Me.cmbNORTENIXTable.TabIndex = 0
        '
        'tabCon
        '
        Me.tabCon.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tabCon.Location = New System.Drawing.Point(8, 36)
        Me.tabCon.Multiline = True
        Me.tabCon.Name = "tabCon"
        Me.tabCon.Size = New System.Drawing.Size(424, 388)
        Me.tabCon.TabIndex = 1
        '
        'Button1
        '
        Me.Button1.Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.Button1.Location = New System.Drawing.Point(272, 432)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "OK"
        '
        'cmdNORTENIXCancel
        '
        Me.cmdNORTENIXCancel.Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.cmdNORTENIXCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdNORTENIXCancel.Location = New System.Drawing.Point(356, 432)
        Me.cmdNORTENIXCancel.Name = "cmdNORTENIXCancel"
        Me.cmdNORTENIXCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdNORTENIXCancel.TabIndex = 3
        Me.cmdNORTENIXCancel.Text = "Cancel"
        '
        'SettingsForm
        '
        Me.AcceptButton = Me.Button1
        Me.CancelButton = Me.cmdNORTENIXCancel
        Me.ClientSize = New System.Drawing.Size(440, 464)
        Me.Controls.Add(Me.cmbNORTENIXTable)
        Me.Controls.Add(Me.tabCon)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.cmdNORTENIXCancel)
        Me.Name = "SettingsForm"
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
