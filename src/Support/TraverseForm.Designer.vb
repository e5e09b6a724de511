Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TraverseForm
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents TabCogo As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents LabXStart As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents CmdDrawStart As System.Windows.Forms.Button
    Friend WithEvents LabYStart As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents LabYCur As System.Windows.Forms.Label
    Friend WithEvents LabXCur As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents LabFid As System.Windows.Forms.Label
    Friend WithEvents LabSta As System.Windows.Forms.Label
    Friend WithEvents CmdEditStart As System.Windows.Forms.Button
    Friend WithEvents FrStraight As System.Windows.Forms.GroupBox
    Friend WithEvents CmbMethod As System.Windows.Forms.ComboBox
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents FrCurve As System.Windows.Forms.GroupBox
    Friend WithEvents TxtC2 As System.Windows.Forms.TextBox
    Friend WithEvents TxtC1 As System.Windows.Forms.TextBox
    Friend WithEvents LabC2 As System.Windows.Forms.Label
    Friend WithEvents LabC1 As System.Windows.Forms.Label
    Friend WithEvents CmbCMethod As System.Windows.Forms.ComboBox
    Friend WithEvents CmdGetXy As System.Windows.Forms.Button
    Friend WithEvents TxtS2 As System.Windows.Forms.TextBox
    Friend WithEvents TxtS1 As System.Windows.Forms.TextBox
    Friend WithEvents LabS2 As System.Windows.Forms.Label
    Friend WithEvents LabS1 As System.Windows.Forms.Label
    Friend WithEvents CmbSMethod As System.Windows.Forms.ComboBox
    Friend WithEvents TxtC3 As System.Windows.Forms.TextBox
    Friend WithEvents LabC3 As System.Windows.Forms.Label
    Friend WithEvents OpCRight As System.Windows.Forms.RadioButton
    Friend WithEvents OpCLeft As System.Windows.Forms.RadioButton
    Friend WithEvents FrTanCurve As System.Windows.Forms.GroupBox
    Friend WithEvents OpTRight As System.Windows.Forms.RadioButton
    Friend WithEvents OpTLeft As System.Windows.Forms.RadioButton
    Friend WithEvents TxtT2 As System.Windows.Forms.TextBox
    Friend WithEvents TxtT1 As System.Windows.Forms.TextBox
    Friend WithEvents LabT2 As System.Windows.Forms.Label
    Friend WithEvents LabT1 As System.Windows.Forms.Label
    Friend WithEvents CmbTMethod As System.Windows.Forms.ComboBox
    Friend WithEvents FrmDir As System.Windows.Forms.GroupBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents CmbAngType As System.Windows.Forms.ComboBox
    Friend WithEvents CmbDirType As System.Windows.Forms.ComboBox
    Friend WithEvents PicDir As System.Windows.Forms.PictureBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents GrLinUnits As System.Windows.Forms.GroupBox
    Friend WithEvents LabOutLinUnits As System.Windows.Forms.Label
    Friend WithEvents CmbInputLinUnits As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents TxtAPrec As System.Windows.Forms.TextBox
    Friend WithEvents TxtLPrec As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents FrQuickDir As System.Windows.Forms.GroupBox
    Friend WithEvents Cmd90Minus As System.Windows.Forms.Button
    Friend WithEvents CmdGetDir As System.Windows.Forms.Button
    Friend WithEvents Cmd90Plus As System.Windows.Forms.Button
    Friend WithEvents CmdAdd As System.Windows.Forms.Button
    Friend WithEvents CmdFinish As System.Windows.Forms.Button
    Friend WithEvents PFlexGrid As System.Windows.Forms.DataGridView
    Friend WithEvents CmdCogoReset As System.Windows.Forms.Button
    Friend WithEvents CmdZoomToTraverse As System.Windows.Forms.Button
    Friend WithEvents CmdCopyTraverse As System.Windows.Forms.Button
    Friend WithEvents CmdExport As System.Windows.Forms.Button
    Friend WithEvents CmdImport As System.Windows.Forms.Button
    Friend WithEvents CmdSelectInverse As System.Windows.Forms.Button
    Friend WithEvents CmdEditCourse As System.Windows.Forms.Button
    Friend WithEvents CmdDeleteCourse As System.Windows.Forms.Button
    Friend WithEvents PFlexGridAtt As System.Windows.Forms.DataGridView
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents GroupBox9 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox8 As System.Windows.Forms.GroupBox
    Friend WithEvents TxtDy As System.Windows.Forms.TextBox
    Friend WithEvents TxtDx As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents OpOpen As System.Windows.Forms.RadioButton
    Friend WithEvents OpClosed As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox10 As System.Windows.Forms.GroupBox
    Friend WithEvents LabAcc As System.Windows.Forms.Label
    Friend WithEvents LabDelta As System.Windows.Forms.Label
    Friend WithEvents LabDeltaY As System.Windows.Forms.Label
    Friend WithEvents LabDeltaX As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents CmdCalcMis As System.Windows.Forms.Button
    Friend WithEvents CmdReject As System.Windows.Forms.Button
    Friend WithEvents CmdAccept As System.Windows.Forms.Button
    Friend WithEvents CmdAdjust As System.Windows.Forms.Button
    Friend WithEvents LabSs1 As System.Windows.Forms.Label
    Friend WithEvents LabCc1 As System.Windows.Forms.Label

#Region "FlexiGrid Columns Defined"
    Friend WithEvents ColumnNo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnDescription As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnDirectionType As System.Windows.Forms.DataGridViewTextBoxColumn
#End Region
    Friend WithEvents FraStart As System.Windows.Forms.GroupBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents ListSubtype As System.Windows.Forms.ListBox
    Friend WithEvents ListDomain As System.Windows.Forms.ListBox
#Region "FlexiGridAttributes"
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents Column3 As System.Windows.Forms.DataGridViewTextBoxColumn
#End Region
    ' Controls the COGO tools fill or read.
    Friend WithEvents chkLockStartSE As System.Windows.Forms.CheckBox
    Friend WithEvents lblFID As System.Windows.Forms.Label
    Friend WithEvents btnKnownTraverseShape As System.Windows.Forms.Button
    Friend WithEvents btnAssignSelectedTraverse As System.Windows.Forms.Button
    Friend WithEvents lblAssignSelectedTraverse As System.Windows.Forms.Label
    Friend WithEvents txtKnownTraverseID As System.Windows.Forms.TextBox
    Friend WithEvents txtIDCol As System.Windows.Forms.TextBox
    Friend WithEvents txtMeasCol As System.Windows.Forms.TextBox

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TabCogo = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.LabXStart = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.CmdDrawStart = New System.Windows.Forms.Button
        Me.LabYStart = New System.Windows.Forms.Label
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.LabYCur = New System.Windows.Forms.Label
        Me.LabXCur = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.LabFid = New System.Windows.Forms.Label
        Me.LabSta = New System.Windows.Forms.Label
        Me.CmdEditStart = New System.Windows.Forms.Button
        Me.FrStraight = New System.Windows.Forms.GroupBox
        Me.CmbMethod = New System.Windows.Forms.ComboBox
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.TabPage4 = New System.Windows.Forms.TabPage
        Me.FrCurve = New System.Windows.Forms.GroupBox
        Me.TxtC2 = New System.Windows.Forms.TextBox
        Me.TxtC1 = New System.Windows.Forms.TextBox
        Me.LabC2 = New System.Windows.Forms.Label
        Me.LabC1 = New System.Windows.Forms.Label
        Me.CmbCMethod = New System.Windows.Forms.ComboBox
        Me.CmdGetXy = New System.Windows.Forms.Button
        Me.TxtS2 = New System.Windows.Forms.TextBox
        Me.TxtS1 = New System.Windows.Forms.TextBox
        Me.LabS2 = New System.Windows.Forms.Label
        Me.LabS1 = New System.Windows.Forms.Label
        Me.CmbSMethod = New System.Windows.Forms.ComboBox
        Me.TxtC3 = New System.Windows.Forms.TextBox
        Me.LabC3 = New System.Windows.Forms.Label
        Me.OpCRight = New System.Windows.Forms.RadioButton
        Me.OpCLeft = New System.Windows.Forms.RadioButton
        Me.FrTanCurve = New System.Windows.Forms.GroupBox
        Me.OpTRight = New System.Windows.Forms.RadioButton
        Me.OpTLeft = New System.Windows.Forms.RadioButton
        Me.TxtT2 = New System.Windows.Forms.TextBox
        Me.TxtT1 = New System.Windows.Forms.TextBox
        Me.LabT2 = New System.Windows.Forms.Label
        Me.LabT1 = New System.Windows.Forms.Label
        Me.CmbTMethod = New System.Windows.Forms.ComboBox
        Me.FrmDir = New System.Windows.Forms.GroupBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.CmbAngType = New System.Windows.Forms.ComboBox
        Me.CmbDirType = New System.Windows.Forms.ComboBox
        Me.PicDir = New System.Windows.Forms.PictureBox
        Me.GroupBox5 = New System.Windows.Forms.GroupBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.GrLinUnits = New System.Windows.Forms.GroupBox
        Me.LabOutLinUnits = New System.Windows.Forms.Label
        Me.CmbInputLinUnits = New System.Windows.Forms.ComboBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.TxtAPrec = New System.Windows.Forms.TextBox
        Me.TxtLPrec = New System.Windows.Forms.TextBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.FrQuickDir = New System.Windows.Forms.GroupBox
        Me.Cmd90Minus = New System.Windows.Forms.Button
        Me.CmdGetDir = New System.Windows.Forms.Button
        Me.Cmd90Plus = New System.Windows.Forms.Button
        Me.CmdAdd = New System.Windows.Forms.Button
        Me.CmdFinish = New System.Windows.Forms.Button
        Me.PFlexGrid = New System.Windows.Forms.DataGridView
        Me.CmdCogoReset = New System.Windows.Forms.Button
        Me.CmdZoomToTraverse = New System.Windows.Forms.Button
        Me.CmdCopyTraverse = New System.Windows.Forms.Button
        Me.CmdExport = New System.Windows.Forms.Button
        Me.CmdImport = New System.Windows.Forms.Button
        Me.CmdSelectInverse = New System.Windows.Forms.Button
        Me.CmdEditCourse = New System.Windows.Forms.Button
        Me.CmdDeleteCourse = New System.Windows.Forms.Button
        Me.PFlexGridAtt = New System.Windows.Forms.DataGridView
        Me.Button2 = New System.Windows.Forms.Button
        Me.Button1 = New System.Windows.Forms.Button
        Me.GroupBox9 = New System.Windows.Forms.GroupBox
        Me.GroupBox8 = New System.Windows.Forms.GroupBox
        Me.TxtDy = New System.Windows.Forms.TextBox
        Me.TxtDx = New System.Windows.Forms.TextBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.OpOpen = New System.Windows.Forms.RadioButton
        Me.OpClosed = New System.Windows.Forms.RadioButton
        Me.GroupBox10 = New System.Windows.Forms.GroupBox
        Me.LabAcc = New System.Windows.Forms.Label
        Me.LabDelta = New System.Windows.Forms.Label
        Me.LabDeltaY = New System.Windows.Forms.Label
        Me.LabDeltaX = New System.Windows.Forms.Label
        Me.Label16 = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me.CmdCalcMis = New System.Windows.Forms.Button
        Me.CmdReject = New System.Windows.Forms.Button
        Me.CmdAccept = New System.Windows.Forms.Button
        Me.CmdAdjust = New System.Windows.Forms.Button
        Me.LabSs1 = New System.Windows.Forms.Label
        Me.LabCc1 = New System.Windows.Forms.Label
        Me.FraStart = New System.Windows.Forms.GroupBox
        Me.Label17 = New System.Windows.Forms.Label
        Me.ListSubtype = New System.Windows.Forms.ListBox
        Me.ListDomain = New System.Windows.Forms.ListBox
        Me.chkLockStartSE = New System.Windows.Forms.CheckBox
        Me.lblFID = New System.Windows.Forms.Label
        Me.btnKnownTraverseShape = New System.Windows.Forms.Button
        Me.btnAssignSelectedTraverse = New System.Windows.Forms.Button
        Me.lblAssignSelectedTraverse = New System.Windows.Forms.Label
        Me.txtKnownTraverseID = New System.Windows.Forms.TextBox
        Me.txtIDCol = New System.Windows.Forms.TextBox
        Me.txtMeasCol = New System.Windows.Forms.TextBox
        Me.ColumnNo = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ColumnDescription = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ColumnDirectionType = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column1 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Column2 = New System.Windows.Forms.DataGridViewCheckBoxColumn
        Me.Column3 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.SuspendLayout()
        '
        'Every control is named after its field; containers lay their controls out in reading order.
        '
        Me.TabCogo.Name = "TabCogo"
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage2.Name = "TabPage2"
        Me.GroupBox1.Name = "GroupBox1"
        Me.LabXStart.Name = "LabXStart"
        Me.Label2.Name = "Label2"
        Me.Label1.Name = "Label1"
        Me.CmdDrawStart.Name = "CmdDrawStart"
        Me.LabYStart.Name = "LabYStart"
        Me.GroupBox2.Name = "GroupBox2"
        Me.LabYCur.Name = "LabYCur"
        Me.LabXCur.Name = "LabXCur"
        Me.Label5.Name = "Label5"
        Me.Label6.Name = "Label6"
        Me.GroupBox3.Name = "GroupBox3"
        Me.LabFid.Name = "LabFid"
        Me.LabSta.Name = "LabSta"
        Me.CmdEditStart.Name = "CmdEditStart"
        Me.FrStraight.Name = "FrStraight"
        Me.CmbMethod.Name = "CmbMethod"
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage4.Name = "TabPage4"
        Me.FrCurve.Name = "FrCurve"
        Me.TxtC2.Name = "TxtC2"
        Me.TxtC1.Name = "TxtC1"
        Me.LabC2.Name = "LabC2"
        Me.LabC1.Name = "LabC1"
        Me.CmbCMethod.Name = "CmbCMethod"
        Me.CmdGetXy.Name = "CmdGetXy"
        Me.TxtS2.Name = "TxtS2"
        Me.TxtS1.Name = "TxtS1"
        Me.LabS2.Name = "LabS2"
        Me.LabS1.Name = "LabS1"
        Me.CmbSMethod.Name = "CmbSMethod"
        Me.TxtC3.Name = "TxtC3"
        Me.LabC3.Name = "LabC3"
        Me.OpCRight.Name = "OpCRight"
        Me.OpCLeft.Name = "OpCLeft"
        Me.FrTanCurve.Name = "FrTanCurve"
        Me.OpTRight.Name = "OpTRight"
        Me.OpTLeft.Name = "OpTLeft"
        Me.TxtT2.Name = "TxtT2"
        Me.TxtT1.Name = "TxtT1"
        Me.LabT2.Name = "LabT2"
        Me.LabT1.Name = "LabT1"
        Me.CmbTMethod.Name = "CmbTMethod"
        Me.FrmDir.Name = "FrmDir"
        Me.Label3.Name = "Label3"
        Me.CmbAngType.Name = "CmbAngType"
        Me.CmbDirType.Name = "CmbDirType"
        Me.PicDir.Name = "PicDir"
        Me.GroupBox5.Name = "GroupBox5"
        Me.Label4.Name = "Label4"
        Me.GrLinUnits.Name = "GrLinUnits"
        Me.LabOutLinUnits.Name = "LabOutLinUnits"
        Me.CmbInputLinUnits.Name = "CmbInputLinUnits"
        Me.Label9.Name = "Label9"
        Me.Label10.Name = "Label10"
        Me.TxtAPrec.Name = "TxtAPrec"
        Me.TxtLPrec.Name = "TxtLPrec"
        Me.Label8.Name = "Label8"
        Me.Label7.Name = "Label7"
        Me.FrQuickDir.Name = "FrQuickDir"
        Me.Cmd90Minus.Name = "Cmd90Minus"
        Me.CmdGetDir.Name = "CmdGetDir"
        Me.Cmd90Plus.Name = "Cmd90Plus"
        Me.CmdAdd.Name = "CmdAdd"
        Me.CmdFinish.Name = "CmdFinish"
        Me.PFlexGrid.Name = "PFlexGrid"
        Me.CmdCogoReset.Name = "CmdCogoReset"
        Me.CmdZoomToTraverse.Name = "CmdZoomToTraverse"
        Me.CmdCopyTraverse.Name = "CmdCopyTraverse"
        Me.CmdExport.Name = "CmdExport"
        Me.CmdImport.Name = "CmdImport"
        Me.CmdSelectInverse.Name = "CmdSelectInverse"
        Me.CmdEditCourse.Name = "CmdEditCourse"
        Me.CmdDeleteCourse.Name = "CmdDeleteCourse"
        Me.PFlexGridAtt.Name = "PFlexGridAtt"
        Me.Button2.Name = "Button2"
        Me.Button1.Name = "Button1"
        Me.GroupBox9.Name = "GroupBox9"
        Me.GroupBox8.Name = "GroupBox8"
        Me.TxtDy.Name = "TxtDy"
        Me.TxtDx.Name = "TxtDx"
        Me.Label12.Name = "Label12"
        Me.Label11.Name = "Label11"
        Me.OpOpen.Name = "OpOpen"
        Me.OpClosed.Name = "OpClosed"
        Me.GroupBox10.Name = "GroupBox10"
        Me.LabAcc.Name = "LabAcc"
        Me.LabDelta.Name = "LabDelta"
        Me.LabDeltaY.Name = "LabDeltaY"
        Me.LabDeltaX.Name = "LabDeltaX"
        Me.Label16.Name = "Label16"
        Me.Label15.Name = "Label15"
        Me.Label14.Name = "Label14"
        Me.Label13.Name = "Label13"
        Me.CmdCalcMis.Name = "CmdCalcMis"
        Me.CmdReject.Name = "CmdReject"
        Me.CmdAccept.Name = "CmdAccept"
        Me.CmdAdjust.Name = "CmdAdjust"
        Me.LabSs1.Name = "LabSs1"
        Me.LabCc1.Name = "LabCc1"
        Me.FraStart.Name = "FraStart"
        Me.Label17.Name = "Label17"
        Me.ListSubtype.Name = "ListSubtype"
        Me.ListDomain.Name = "ListDomain"
        Me.chkLockStartSE.Name = "chkLockStartSE"
        Me.lblFID.Name = "lblFID"
        Me.btnKnownTraverseShape.Name = "btnKnownTraverseShape"
        Me.btnAssignSelectedTraverse.Name = "btnAssignSelectedTraverse"
        Me.lblAssignSelectedTraverse.Name = "lblAssignSelectedTraverse"
        Me.txtKnownTraverseID.Name = "txtKnownTraverseID"
        Me.txtIDCol.Name = "txtIDCol"
        Me.txtMeasCol.Name = "txtMeasCol"
        Me.TabPage1.Text = "Start"
        Me.TabPage2.Text = "Courses"
        Me.TabPage3.Text = "Directions and closure"
        Me.TabPage4.Text = "Attributes"
        Me.GroupBox1.Text = "Start point"
        Me.GroupBox2.Text = "Current point"
        Me.Label1.Text = "X"
        Me.Label2.Text = "Y"
        Me.Label5.Text = "X"
        Me.Label6.Text = "Y"
        Me.CmdDrawStart.Text = "Set start"
        Me.CmdEditStart.Text = "Edit start"
        Me.chkLockStartSE.Text = "Lock start"
        Me.FrStraight.Text = "Line"
        Me.FrCurve.Text = "Curve"
        Me.FrTanCurve.Text = "Tangent curve"
        Me.FrQuickDir.Text = "Direction"
        Me.CmdGetXy.Text = "Get XY"
        Me.OpCLeft.Text = "Left"
        Me.OpCRight.Text = "Right"
        Me.OpTLeft.Text = "Left"
        Me.OpTRight.Text = "Right"
        Me.Cmd90Minus.Text = "-90"
        Me.CmdGetDir.Text = "Get direction"
        Me.Cmd90Plus.Text = "+90"
        Me.CmdAdd.Text = "Add"
        Me.CmdFinish.Text = "Finish"
        Me.CmdEditCourse.Text = "Edit course"
        Me.CmdDeleteCourse.Text = "Delete course"
        Me.CmdCogoReset.Text = "Reset"
        Me.CmdZoomToTraverse.Text = "Zoom to traverse"
        Me.CmdCopyTraverse.Text = "Copy traverse"
        Me.CmdExport.Text = "Export"
        Me.CmdImport.Text = "Import"
        Me.CmdSelectInverse.Text = "Select traverse"
        Me.FrmDir.Text = "Direction type and units"
        Me.GroupBox5.Text = "Precision"
        Me.Label7.Text = "Angle precision"
        Me.Label8.Text = "Linear precision"
        Me.GrLinUnits.Text = "Linear units"
        Me.Label9.Text = "Input"
        Me.Label10.Text = "Output"
        Me.GroupBox9.Text = "Traverse"
        Me.OpOpen.Text = "Open"
        Me.OpClosed.Text = "Closed"
        Me.GroupBox8.Text = "Closing point"
        Me.Label11.Text = "X"
        Me.Label12.Text = "Y"
        Me.GroupBox10.Text = "Misclosure"
        Me.Label13.Text = "Delta X"
        Me.Label14.Text = "Delta Y"
        Me.Label15.Text = "Misclosure"
        Me.Label16.Text = "Accuracy"
        Me.CmdCalcMis.Text = "Calculate"
        Me.CmdAdjust.Text = "Adjust"
        Me.CmdAccept.Text = "Accept"
        Me.CmdReject.Text = "Reject"
        Me.Button1.Text = "Check all"
        Me.Button2.Text = "Clear all"
        Me.btnKnownTraverseShape.Text = "Known traverse shape"
        Me.btnAssignSelectedTraverse.Text = "Assign selected traverse"
        Me.ColumnNo.HeaderText = "No"
        Me.ColumnDescription.HeaderText = "Course"
        Me.ColumnDirectionType.HeaderText = "Direction type"
        Me.Column1.HeaderText = "Field"
        Me.Column2.HeaderText = "Use"
        Me.Column3.HeaderText = "Value"
        Me.Cmd90Minus.Image = ImageResources.Minus90Icon
        Me.Cmd90Minus.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Cmd90Plus.Image = ImageResources.Plus90Icon
        Me.Cmd90Plus.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.CmdZoomToTraverse.Image = ImageResources.zoom_to_traverse
        Me.CmdZoomToTraverse.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.CmdCopyTraverse.Image = ImageResources.copy_traverse
        Me.CmdCopyTraverse.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.CmdExport.Image = ImageResources.export3
        Me.CmdExport.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.CmdImport.Image = ImageResources.import3
        Me.CmdImport.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.CmdCogoReset.Image = ImageResources.reset1
        Me.CmdCogoReset.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.CmdEditCourse.Image = ImageResources.edit1
        Me.CmdEditCourse.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.CmdDeleteCourse.Image = ImageResources.delete1
        Me.CmdDeleteCourse.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.CmdSelectInverse.Image = ImageResources.select_inverse
        Me.CmdSelectInverse.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.CmdDrawStart.Image = ImageResources.cogoSetStartPoint_1
        Me.CmdDrawStart.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.CmdFinish.Image = ImageResources.Ok
        Me.CmdFinish.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ColumnNo.Name = "ColumnNo"
        Me.ColumnDescription.Name = "ColumnDescription"
        Me.ColumnDirectionType.Name = "ColumnDirectionType"
        Me.Column1.Name = "Column1"
        Me.Column2.Name = "Column2"
        Me.Column3.Name = "Column3"
        Me.PFlexGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColumnNo, Me.ColumnDescription, Me.ColumnDirectionType})
        Me.PFlexGridAtt.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column1, Me.Column2, Me.Column3})
        Me.ColumnDescription.Width = 220
        For Each grid As System.Windows.Forms.DataGridView In New System.Windows.Forms.DataGridView() {Me.PFlexGrid, Me.PFlexGridAtt}
            grid.AllowUserToAddRows = False
            grid.RowHeadersVisible = False
            grid.Size = New System.Drawing.Size(400, 150)
        Next
        Me.PFlexGrid.ReadOnly = True
        Me.PFlexGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.PFlexGrid.MultiSelect = False
        Me.Column1.ReadOnly = True
        Me.PicDir.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PicDir.Size = New System.Drawing.Size(48, 48)
        Me.lblAssignSelectedTraverse.Visible = False
        For Each combo As System.Windows.Forms.ComboBox In New System.Windows.Forms.ComboBox() {Me.CmbMethod, Me.CmbSMethod, Me.CmbCMethod, Me.CmbTMethod, Me.CmbDirType, Me.CmbAngType, Me.CmbInputLinUnits}
            combo.Width = 200
        Next
        Me.TabCogo.TabPages.AddRange(New System.Windows.Forms.TabPage() {Me.TabPage1, Me.TabPage2, Me.TabPage3, Me.TabPage4})
        AddFlow(Me.TabPage1, New System.Windows.Forms.Control() {Me.FraStart})
        AddFlow(Me.FraStart, New System.Windows.Forms.Control() {Me.Label17, Me.GroupBox1, Me.GroupBox2, Me.GroupBox3})
        AddFlow(Me.GroupBox1, New System.Windows.Forms.Control() {Me.Label1, Me.LabXStart, Me.Label2, Me.LabYStart, Me.CmdDrawStart, Me.chkLockStartSE})
        AddFlow(Me.GroupBox2, New System.Windows.Forms.Control() {Me.Label5, Me.LabXCur, Me.Label6, Me.LabYCur})
        AddFlow(Me.GroupBox3, New System.Windows.Forms.Control() {Me.LabFid, Me.LabSta, Me.CmdEditStart})
        AddFlow(Me.TabPage2, New System.Windows.Forms.Control() {Me.CmbMethod, Me.FrStraight, Me.FrCurve, Me.FrTanCurve, Me.FrQuickDir, Me.CmdAdd, _
                Me.CmdFinish, Me.PFlexGrid, Me.CmdEditCourse, Me.CmdDeleteCourse, Me.CmdCogoReset, Me.CmdZoomToTraverse, _
                Me.CmdCopyTraverse, Me.CmdExport, Me.CmdImport, Me.CmdSelectInverse})
        AddFlow(Me.FrStraight, New System.Windows.Forms.Control() {Me.CmbSMethod, Me.LabS1, Me.TxtS1, Me.LabS2, Me.TxtS2, Me.CmdGetXy, _
                Me.LabSs1})
        AddFlow(Me.FrCurve, New System.Windows.Forms.Control() {Me.CmbCMethod, Me.LabC1, Me.TxtC1, Me.LabC2, Me.TxtC2, Me.LabC3, _
                Me.TxtC3, Me.OpCLeft, Me.OpCRight, Me.LabCc1})
        AddFlow(Me.FrTanCurve, New System.Windows.Forms.Control() {Me.CmbTMethod, Me.LabT1, Me.TxtT1, Me.LabT2, Me.TxtT2, Me.OpTLeft, _
                Me.OpTRight})
        AddFlow(Me.FrQuickDir, New System.Windows.Forms.Control() {Me.Cmd90Minus, Me.CmdGetDir, Me.Cmd90Plus})
        AddFlow(Me.TabPage3, New System.Windows.Forms.Control() {Me.FrmDir, Me.GroupBox5, Me.GrLinUnits, Me.GroupBox9, Me.GroupBox8, Me.GroupBox10})
        AddFlow(Me.FrmDir, New System.Windows.Forms.Control() {Me.Label3, Me.CmbDirType, Me.CmbAngType, Me.PicDir})
        AddFlow(Me.GroupBox5, New System.Windows.Forms.Control() {Me.Label4, Me.Label7, Me.TxtAPrec, Me.Label8, Me.TxtLPrec})
        AddFlow(Me.GrLinUnits, New System.Windows.Forms.Control() {Me.Label9, Me.CmbInputLinUnits, Me.Label10, Me.LabOutLinUnits})
        AddFlow(Me.GroupBox9, New System.Windows.Forms.Control() {Me.OpOpen, Me.OpClosed})
        AddFlow(Me.GroupBox8, New System.Windows.Forms.Control() {Me.Label11, Me.TxtDx, Me.Label12, Me.TxtDy})
        AddFlow(Me.GroupBox10, New System.Windows.Forms.Control() {Me.Label13, Me.LabDeltaX, Me.Label14, Me.LabDeltaY, Me.Label15, Me.LabDelta, _
                Me.Label16, Me.LabAcc, Me.CmdCalcMis, Me.CmdAdjust, Me.CmdAccept, Me.CmdReject})
        AddFlow(Me.TabPage4, New System.Windows.Forms.Control() {Me.PFlexGridAtt, Me.ListSubtype, Me.ListDomain, Me.Button1, Me.Button2, Me.txtIDCol, _
                Me.txtMeasCol, Me.lblFID, Me.txtKnownTraverseID, Me.btnKnownTraverseShape, Me.btnAssignSelectedTraverse, Me.lblAssignSelectedTraverse})
        '
        'TraverseForm
        '
        Me.ClientSize = New System.Drawing.Size(460, 520)
        Me.TabCogo.Size = Me.ClientSize
        Me.Controls.Add(Me.TabCogo)
        Me.Name = "TraverseForm"
        Me.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' Lays controls out in a panel: a group box stacks its controls and takes the size they need,
    ''' a page or tab lays its groups left to right and scrolls.
    ''' </summary>
    Private Sub AddFlow(ByVal container As System.Windows.Forms.Control, ByVal controls As System.Windows.Forms.Control())
        Dim flow As New System.Windows.Forms.FlowLayoutPanel
        flow.Controls.AddRange(controls)
        If TypeOf container Is System.Windows.Forms.GroupBox Then
            flow.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
            flow.WrapContents = False
            flow.AutoSize = True
            flow.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
            flow.Location = New System.Drawing.Point(3, 16)
            container.AutoSize = True
        Else
            flow.Dock = System.Windows.Forms.DockStyle.Fill
            flow.AutoScroll = True
        End If
        For Each c As System.Windows.Forms.Control In controls
            If TypeOf c Is System.Windows.Forms.Button OrElse TypeOf c Is System.Windows.Forms.Label OrElse TypeOf c Is System.Windows.Forms.CheckBox OrElse TypeOf c Is System.Windows.Forms.RadioButton Then c.AutoSize = True
            If TypeOf c Is System.Windows.Forms.Label Then c.MinimumSize = New System.Drawing.Size(80, 13)
        Next
        container.Controls.Add(flow)
    End Sub
End Class
End Namespace
