Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LayerSelectionForm
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    Public HintToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents OpenFD As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents LabSelected As System.Windows.Forms.Label
    Friend WithEvents CmbNames As System.Windows.Forms.ComboBox
    Friend WithEvents CmbTypes As System.Windows.Forms.ComboBox
    Friend WithEvents CmbHow As System.Windows.Forms.ComboBox
    Friend WithEvents CmdSelect As System.Windows.Forms.Button
    Friend WithEvents CmdClose As System.Windows.Forms.Button
    Friend WithEvents CmdGroupElements As System.Windows.Forms.Button
    Friend WithEvents CmdDelete As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.HintToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.OpenFD = New System.Windows.Forms.OpenFileDialog()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.CmbNames = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.CmbTypes = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.CmbHow = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.LabSelected = New System.Windows.Forms.Label()
        Me.CmdSelect = New System.Windows.Forms.Button()
        Me.CmdGroupElements = New System.Windows.Forms.Button()
        Me.CmdDelete = New System.Windows.Forms.Button()
        Me.CmdClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        Me.Label1.Location = New System.Drawing.Point(12, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(90, 20)
        Me.Label1.Text = "Names"
        Me.CmbNames.Location = New System.Drawing.Point(110, 12)
        Me.CmbNames.Name = "CmbNames"
        Me.CmbNames.Size = New System.Drawing.Size(250, 21)
        Me.CmbNames.TabIndex = 0
        Me.Label2.Location = New System.Drawing.Point(12, 42)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(90, 20)
        Me.Label2.Text = "Types"
        Me.CmbTypes.Location = New System.Drawing.Point(110, 40)
        Me.CmbTypes.Name = "CmbTypes"
        Me.CmbTypes.Size = New System.Drawing.Size(250, 21)
        Me.CmbTypes.TabIndex = 1
        Me.Label3.Location = New System.Drawing.Point(12, 70)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(90, 20)
        Me.Label3.Text = "How"
        Me.CmbHow.Location = New System.Drawing.Point(110, 68)
        Me.CmbHow.Name = "CmbHow"
        Me.CmbHow.Size = New System.Drawing.Size(250, 21)
        Me.CmbHow.TabIndex = 2
        Me.Label4.Location = New System.Drawing.Point(12, 98)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(90, 20)
        Me.Label4.Text = "Selected"
        Me.LabSelected.Location = New System.Drawing.Point(110, 98)
        Me.LabSelected.Name = "LabSelected"
        Me.LabSelected.Size = New System.Drawing.Size(250, 20)
        Me.LabSelected.Text = ""
        Me.CmdSelect.Location = New System.Drawing.Point(12, 128)
        Me.CmdSelect.Name = "CmdSelect"
        Me.CmdSelect.Size = New System.Drawing.Size(80, 23)
        Me.CmdSelect.TabIndex = 3
        Me.CmdSelect.Text = "Select"
        Me.CmdGroupElements.Location = New System.Drawing.Point(98, 128)
        Me.CmdGroupElements.Name = "CmdGroupElements"
        Me.CmdGroupElements.Size = New System.Drawing.Size(110, 23)
        Me.CmdGroupElements.TabIndex = 4
        Me.CmdGroupElements.Text = "Group elements"
        Me.CmdDelete.Location = New System.Drawing.Point(214, 128)
        Me.CmdDelete.Name = "CmdDelete"
        Me.CmdDelete.Size = New System.Drawing.Size(70, 23)
        Me.CmdDelete.TabIndex = 5
        Me.CmdDelete.Text = "Delete"
        Me.CmdClose.Location = New System.Drawing.Point(290, 128)
        Me.CmdClose.Name = "CmdClose"
        Me.CmdClose.Size = New System.Drawing.Size(70, 23)
        Me.CmdClose.TabIndex = 6
        Me.CmdClose.Text = "Close"
        Me.CmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ClientSize = New System.Drawing.Size(372, 164)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label1, Me.CmbNames, Me.Label2, Me.CmbTypes, Me.Label3, Me.CmbHow, Me.Label4, Me.LabSelected, Me.CmdSelect, Me.CmdGroupElements, Me.CmdDelete, Me.CmdClose})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.CancelButton = Me.CmdClose
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "LayerSelectionForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
End Namespace
