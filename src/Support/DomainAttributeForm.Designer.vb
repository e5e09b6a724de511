Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DomainAttributeForm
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

    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents PFlexGridAtt As System.Windows.Forms.DataGridView
    Friend WithEvents ListDomain As System.Windows.Forms.ListBox
    Friend WithEvents ListSubtype As System.Windows.Forms.ListBox
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents Column3 As System.Windows.Forms.DataGridViewTextBoxColumn

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Column1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column2 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Column3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.PFlexGridAtt = New System.Windows.Forms.DataGridView()
        Me.ListDomain = New System.Windows.Forms.ListBox()
        Me.ListSubtype = New System.Windows.Forms.ListBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        Me.Column1.HeaderText = "Field"
        Me.Column1.Name = "Column1"
        Me.Column1.ReadOnly = True
        Me.Column2.HeaderText = "Copy"
        Me.Column2.Name = "Column2"
        Me.Column3.HeaderText = "Value"
        Me.Column3.Name = "Column3"
        Me.PFlexGridAtt.Location = New System.Drawing.Point(12, 12)
        Me.PFlexGridAtt.Name = "PFlexGridAtt"
        Me.PFlexGridAtt.Size = New System.Drawing.Size(340, 250)
        Me.PFlexGridAtt.TabIndex = 0
        Me.PFlexGridAtt.AllowUserToAddRows = False
        Me.PFlexGridAtt.RowHeadersVisible = False
        Me.PFlexGridAtt.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column1, Me.Column2, Me.Column3})
        Me.ListDomain.Location = New System.Drawing.Point(362, 12)
        Me.ListDomain.Name = "ListDomain"
        Me.ListDomain.Size = New System.Drawing.Size(150, 121)
        Me.ListDomain.TabIndex = 1
        Me.ListSubtype.Location = New System.Drawing.Point(362, 141)
        Me.ListSubtype.Name = "ListSubtype"
        Me.ListSubtype.Size = New System.Drawing.Size(150, 121)
        Me.ListSubtype.TabIndex = 2
        Me.Button1.Location = New System.Drawing.Point(332, 272)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(85, 23)
        Me.Button1.TabIndex = 3
        Me.Button1.Text = "Button1"
        Me.Button2.Location = New System.Drawing.Point(427, 272)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(85, 23)
        Me.Button2.TabIndex = 4
        Me.Button2.Text = "Button2"
        Me.ClientSize = New System.Drawing.Size(524, 307)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.PFlexGridAtt, Me.ListDomain, Me.ListSubtype, Me.Button1, Me.Button2})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.ShowInTaskbar = False
        Me.Name = "DomainAttributeForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
End Namespace
