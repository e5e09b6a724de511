Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LayerSelectionForm2
    Inherits System.Windows.Forms.Form

    ' フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    Public WithEvents NameCombo As System.Windows.Forms.ComboBox
    Public WithEvents LayerCombo As System.Windows.Forms.ComboBox
    ' The tools read these boxes by name: layer boxes and field boxes list the map's layers and
    ' the fields of the layer beside them; the others take a value as typed.
    Public WithEvents cboLayer As System.Windows.Forms.ComboBox
    Public WithEvents cboTarget As System.Windows.Forms.ComboBox
    Public WithEvents cboQLayer As System.Windows.Forms.ComboBox
    Public WithEvents cboEChsDataLayer As System.Windows.Forms.ComboBox
    Public WithEvents cmbSearchLayer As System.Windows.Forms.ComboBox
    Public WithEvents InputLayerBox As System.Windows.Forms.ComboBox
    Public WithEvents TargetLayerBox As System.Windows.Forms.ComboBox
    Public WithEvents DestLayerInput As System.Windows.Forms.ComboBox
    Public WithEvents LayerName As System.Windows.Forms.ComboBox
    Public WithEvents TextBox_TileLayerName As System.Windows.Forms.ComboBox
    Public WithEvents axTextBoxLayer As System.Windows.Forms.ComboBox
    Public WithEvents ET_Search_Centre As System.Windows.Forms.ComboBox
    Public WithEvents cboField As System.Windows.Forms.ComboBox
    Public WithEvents cboSureField As System.Windows.Forms.ComboBox
    Public WithEvents FieldName As System.Windows.Forms.ComboBox
    Public WithEvents cboNewValue As System.Windows.Forms.ComboBox
    Public WithEvents cboTrans As System.Windows.Forms.ComboBox
    Public WithEvents VerticesInput As System.Windows.Forms.TextBox
    Public WithEvents axTextBoxLogFile As System.Windows.Forms.TextBox
    Public WithEvents ET_Search_Data As System.Windows.Forms.TextBox
    Public WithEvents TextBox_TileLayerCreateBy As System.Windows.Forms.TextBox
    Public WithEvents lblSearchLayer As System.Windows.Forms.Label
    Friend WithEvents BoxTable As System.Windows.Forms.TableLayoutPanel

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BoxTable = New System.Windows.Forms.TableLayoutPanel
        Me.NameCombo = New System.Windows.Forms.ComboBox
        Me.LayerCombo = New System.Windows.Forms.ComboBox
        Me.cboLayer = New System.Windows.Forms.ComboBox
        Me.cboField = New System.Windows.Forms.ComboBox
        Me.cboTarget = New System.Windows.Forms.ComboBox
        Me.cboSureField = New System.Windows.Forms.ComboBox
        Me.cboQLayer = New System.Windows.Forms.ComboBox
        Me.cboTrans = New System.Windows.Forms.ComboBox
        Me.cboEChsDataLayer = New System.Windows.Forms.ComboBox
        Me.cboNewValue = New System.Windows.Forms.ComboBox
        Me.cmbSearchLayer = New System.Windows.Forms.ComboBox
        Me.lblSearchLayer = New System.Windows.Forms.Label
        Me.InputLayerBox = New System.Windows.Forms.ComboBox
        Me.TargetLayerBox = New System.Windows.Forms.ComboBox
        Me.DestLayerInput = New System.Windows.Forms.ComboBox
        Me.VerticesInput = New System.Windows.Forms.TextBox
        Me.LayerName = New System.Windows.Forms.ComboBox
        Me.FieldName = New System.Windows.Forms.ComboBox
        Me.TextBox_TileLayerName = New System.Windows.Forms.ComboBox
        Me.TextBox_TileLayerCreateBy = New System.Windows.Forms.TextBox
        Me.axTextBoxLayer = New System.Windows.Forms.ComboBox
        Me.axTextBoxLogFile = New System.Windows.Forms.TextBox
        Me.ET_Search_Centre = New System.Windows.Forms.ComboBox
        Me.ET_Search_Data = New System.Windows.Forms.TextBox
        Me.BoxTable.SuspendLayout()
        Me.SuspendLayout()
        Me.NameCombo.Name = "NameCombo"
        Me.LayerCombo.Name = "LayerCombo"
        Me.cboLayer.Name = "cboLayer"
        Me.cboField.Name = "cboField"
        Me.cboTarget.Name = "cboTarget"
        Me.cboSureField.Name = "cboSureField"
        Me.cboQLayer.Name = "cboQLayer"
        Me.cboTrans.Name = "cboTrans"
        Me.cboEChsDataLayer.Name = "cboEChsDataLayer"
        Me.cboNewValue.Name = "cboNewValue"
        Me.cmbSearchLayer.Name = "cmbSearchLayer"
        Me.lblSearchLayer.Name = "lblSearchLayer"
        Me.InputLayerBox.Name = "InputLayerBox"
        Me.TargetLayerBox.Name = "TargetLayerBox"
        Me.DestLayerInput.Name = "DestLayerInput"
        Me.VerticesInput.Name = "VerticesInput"
        Me.LayerName.Name = "LayerName"
        Me.FieldName.Name = "FieldName"
        Me.TextBox_TileLayerName.Name = "TextBox_TileLayerName"
        Me.TextBox_TileLayerCreateBy.Name = "TextBox_TileLayerCreateBy"
        Me.axTextBoxLayer.Name = "axTextBoxLayer"
        Me.axTextBoxLogFile.Name = "axTextBoxLogFile"
        Me.ET_Search_Centre.Name = "ET_Search_Centre"
        Me.ET_Search_Data.Name = "ET_Search_Data"
        '
        'BoxTable: one row per box, its name on the left
        '
        Me.BoxTable.AutoScroll = True
        Me.BoxTable.ColumnCount = 2
        Me.BoxTable.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BoxTable.Name = "BoxTable"
        For Each box As System.Windows.Forms.Control In New System.Windows.Forms.Control() {Me.NameCombo, Me.LayerCombo, Me.cboLayer, Me.cboField, Me.cboTarget, Me.cboSureField, _
                Me.cboQLayer, Me.cboTrans, Me.cboEChsDataLayer, Me.cboNewValue, Me.cmbSearchLayer, Me.lblSearchLayer, Me.InputLayerBox, _
                Me.TargetLayerBox, Me.DestLayerInput, Me.VerticesInput, Me.LayerName, Me.FieldName, Me.TextBox_TileLayerName, _
                Me.TextBox_TileLayerCreateBy, Me.axTextBoxLayer, Me.axTextBoxLogFile, Me.ET_Search_Centre, Me.ET_Search_Data}
            Dim caption As New System.Windows.Forms.Label
            caption.AutoSize = True
            caption.Anchor = System.Windows.Forms.AnchorStyles.Left
            caption.Text = box.Name
            box.Width = 200
            Me.BoxTable.Controls.Add(caption)
            Me.BoxTable.Controls.Add(box)
        Next
        '
        'LayerSelectionForm2
        '
        Me.ClientSize = New System.Drawing.Size(400, 480)
        Me.Controls.Add(Me.BoxTable)
        Me.Name = "LayerSelectionForm2"
        Me.BoxTable.ResumeLayout(False)
        Me.BoxTable.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
