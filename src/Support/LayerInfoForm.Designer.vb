Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LayerInfoForm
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
    Public WithEvents Left1 As System.Windows.Forms.Label
    Public WithEvents Left2 As System.Windows.Forms.Label
    Public WithEvents Left3 As System.Windows.Forms.Label
    Public WithEvents Left4 As System.Windows.Forms.Label
    Public WithEvents Left11 As System.Windows.Forms.Label
    Public WithEvents Left12 As System.Windows.Forms.Label
    Public WithEvents Left13 As System.Windows.Forms.Label
    Public WithEvents Left21 As System.Windows.Forms.Label
    Public WithEvents Left22 As System.Windows.Forms.Label
    Public WithEvents Left23 As System.Windows.Forms.Label
    Public WithEvents CdoPg As System.Windows.Forms.ComboBox
    Public WithEvents Cdolayergeom As System.Windows.Forms.ComboBox
    Public WithEvents Cdoclosepg As System.Windows.Forms.ComboBox
    Public WithEvents nodec As System.Windows.Forms.ComboBox
    Public WithEvents PicBox As System.Windows.Forms.PictureBox
    Public WithEvents VertCoche As System.Windows.Forms.CheckBox
    Public WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents InfoTable As System.Windows.Forms.TableLayoutPanel

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.InfoTable = New System.Windows.Forms.TableLayoutPanel
        Me.OkButton = New System.Windows.Forms.Button
        Me.Left1 = New System.Windows.Forms.Label
        Me.Left2 = New System.Windows.Forms.Label
        Me.Left3 = New System.Windows.Forms.Label
        Me.Left4 = New System.Windows.Forms.Label
        Me.Left11 = New System.Windows.Forms.Label
        Me.Left12 = New System.Windows.Forms.Label
        Me.Left13 = New System.Windows.Forms.Label
        Me.Left21 = New System.Windows.Forms.Label
        Me.Left22 = New System.Windows.Forms.Label
        Me.Left23 = New System.Windows.Forms.Label
        Me.CdoPg = New System.Windows.Forms.ComboBox
        Me.Cdolayergeom = New System.Windows.Forms.ComboBox
        Me.Cdoclosepg = New System.Windows.Forms.ComboBox
        Me.nodec = New System.Windows.Forms.ComboBox
        Me.PicBox = New System.Windows.Forms.PictureBox
        Me.VertCoche = New System.Windows.Forms.CheckBox
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.InfoTable.SuspendLayout()
        Me.SuspendLayout()
        Me.Left1.Name = "Left1"
        Me.Left2.Name = "Left2"
        Me.Left3.Name = "Left3"
        Me.Left4.Name = "Left4"
        Me.Left11.Name = "Left11"
        Me.Left12.Name = "Left12"
        Me.Left13.Name = "Left13"
        Me.Left21.Name = "Left21"
        Me.Left22.Name = "Left22"
        Me.Left23.Name = "Left23"
        Me.CdoPg.Name = "CdoPg"
        Me.Cdolayergeom.Name = "Cdolayergeom"
        Me.Cdoclosepg.Name = "Cdoclosepg"
        Me.nodec.Name = "nodec"
        Me.PicBox.Name = "PicBox"
        Me.VertCoche.Name = "VertCoche"
        Me.CheckBox1.Name = "CheckBox1"
        Me.PicBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PicBox.Size = New System.Drawing.Size(32, 32)
        '
        'InfoTable: one row per control, its name on the left
        '
        Me.InfoTable.AutoScroll = True
        Me.InfoTable.ColumnCount = 2
        Me.InfoTable.Dock = System.Windows.Forms.DockStyle.Fill
        Me.InfoTable.Name = "InfoTable"
        For Each box As System.Windows.Forms.Control In New System.Windows.Forms.Control() {Me.Left1, Me.Left2, Me.Left3, Me.Left4, Me.Left11, Me.Left12, Me.Left13, Me.Left21, _
                Me.Left22, Me.Left23, Me.CdoPg, Me.Cdolayergeom, Me.Cdoclosepg, Me.nodec, Me.PicBox, Me.VertCoche, Me.CheckBox1}
            Dim caption As New System.Windows.Forms.Label
            caption.AutoSize = True
            caption.Anchor = System.Windows.Forms.AnchorStyles.Left
            caption.Text = box.Name
            If Not TypeOf box Is System.Windows.Forms.PictureBox Then box.Width = 200
            Me.InfoTable.Controls.Add(caption)
            Me.InfoTable.Controls.Add(box)
        Next
        '
        'OkButton
        '
        Me.OkButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OkButton.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.OkButton.Name = "OkButton"
        Me.OkButton.Text = "OK"
        '
        'LayerInfoForm
        '
        Me.AcceptButton = Me.OkButton
        Me.ClientSize = New System.Drawing.Size(320, 460)
        Me.Controls.Add(Me.InfoTable)
        Me.Controls.Add(Me.OkButton)
        Me.Name = "LayerInfoForm"
        Me.InfoTable.ResumeLayout(False)
        Me.InfoTable.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
