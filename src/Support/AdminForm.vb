Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Namespace Support
''' <summary>
''' A Windows Forms dialog over the ArcMap focus map: it lists feature layers, builds a field grid
''' from the chosen source layer, and also offers a reversible text encoding pair.
''' </summary>
Friend Class AdminForm
    Inherits System.Windows.Forms.Form

    Private pAppDisplay As IAppDisplay
    Private pMxDoc As IMxDocument
    Private pClickPoint As IPoint
    Private lngValue1 As Long
    Private lngValue2 As Long
    Private lngValue3 As Long
    Private lngValue4 As Long
    Private intValue1 As Integer
    Private intValue2 As Integer
    Private pActiveView As IActiveView
    Private objValue1 As Object
    Private objValue2 As Object
    Private blnFlag1 As Boolean
    Private lngValue5 As Long
    Private pSegment As ISegment
    Private dblValue As Double
    Private blnFlag2 As Boolean
    Private blnFlag3 As Boolean
    Private intValue3 As Integer
    Private intValue4 As Integer
    Private pPolyline As IPolyline
    Private blnFlag4 As Boolean = True

    ''' <summary>
    ''' InitializeComponent must run first, since it creates the controls these handlers attach to;
    ''' the handlers are wired here by AddHandler rather than by Handles clauses.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler Me.FormClosed, AddressOf AdminForm_FormClosed
        AddHandler Me.Load, AddressOf AdminForm_Load
        AddHandler Me.Resize, AddressOf AdminForm_Resize
        AddHandler ListDomain.Click, AddressOf ListDomain_Click
        AddHandler ListSubtype.Click, AddressOf ListSubtype_Click
        AddHandler FirstTab.Enter, AddressOf FirstTab_Enter
        AddHandler SecondTab.Enter, AddressOf SecondTab_Enter
        AddHandler AttributeGrid.CellValueChanged, AddressOf AttributeGrid_CellValueChanged
        AddHandler AttributeGrid.CellContentClick, AddressOf AttributeGrid_CellContentClick
        AddHandler AttributeGrid.EditingControlShowing, AddressOf AttributeGrid_EditingControlShowing
        AddHandler AttributeGrid.CellMouseUp, AddressOf AttributeGrid_CellMouseUp
        AddHandler AttributeGrid.CellClick, AddressOf AttributeGrid_CellClick
        AddHandler SecondButton.Click, AddressOf SecondButton_Click
        AddHandler FirstButton.Click, AddressOf FirstButton_Click
        AddHandler PasteToSelectedButton.Click, AddressOf PasteToSelectedButton_Click
        AddHandler SourceComboBox.SelectedIndexChanged, AddressOf SourceComboBox_SelectedIndexChanged
        AddHandler VerTargetComboBox.SelectedIndexChanged, AddressOf VerTargetComboBox_SelectedIndexChanged
        AddHandler TargetComboBox.SelectedIndexChanged, AddressOf TargetComboBox_SelectedIndexChanged
        AddHandler TargetComboBox.MouseLeave, AddressOf TargetComboBox_MouseLeave
        AddHandler TargetComboBox.Leave, AddressOf TargetComboBox_Leave
        AddHandler VerSourceComboBox.SelectedIndexChanged, AddressOf VerSourceComboBox_SelectedIndexChanged
        AddHandler FourthButton.Click, AddressOf FourthButton_Click
        AddHandler FifthButton.Click, AddressOf FifthButton_Click
        AddHandler AllowCheckBox.CheckedChanged, AddressOf AllowCheckBox_CheckedChanged
        AddHandler PassTextBox.KeyDown, AddressOf PassTextBox_KeyDown
        AddHandler ItemList.Click, AddressOf ItemList_Click
    End Sub

    ''' <summary>
    ''' Needs to be set before the form loads: AdminForm_Load and
    ''' SourceComboBox_SelectedIndexChanged both read FocusMap through this field with no null
    ''' check.
    ''' </summary>
    Public WriteOnly Property MxDocument() As IMxDocument
        Set(ByVal value As IMxDocument)
            pMxDoc = value
        End Set
    End Property

    Public WriteOnly Property AppDisplay() As IAppDisplay
        Set(ByVal value As IAppDisplay)
            pAppDisplay = value
        End Set
    End Property

    Public WriteOnly Property ClickPoint() As IPoint
        Set(ByVal value As IPoint)
            pClickPoint = value
        End Set
    End Property

    ''' <summary>
    ''' Turns each character into a five-character group: a tag letter giving how many digits the
    ''' shifted character code has, those digits, then random digits to pad the group to five. The
    ''' padding makes the output differ between calls for the same text, yet DecryptTextA ignores
    ''' it. Empty input gives an empty string.
    ''' </summary>
    Public Function EncryptTextA(ByVal Text As String) As String
        ' With an offset of 1, 'A' (code 65) is written as 66.
        Const FirstChar As Integer = 1      'AQUI VA EL = A LO QUE DESEAS HACE EL CIFRADO
        Dim ASCII As String, Inligne As String = String.Empty
        Dim i As Integer
        For i = 1 To Len(Text)
            ' The shifted code is stored as decimal text, so Len below counts its digits.
            ASCII = Asc(Mid(Text, i, 1)) + FirstChar
            ' Worked case: 'A' gives "66", two digits, so the group is Y, then 66, then two random
            ' digits, e.g. Y6637; the tags Z, Y, X and Q stand for one to four digits.
            Select Case Len(ASCII)
                Case 1 : Inligne &= "Z" & ASCII & Int(10 * Rnd()) + 0 & Int(10 * Rnd()) + 0 & Int(10 * Rnd()) + 0
                Case 2 : Inligne &= "Y" & ASCII & Int(10 * Rnd()) + 0 & Int(10 * Rnd()) + 0
                Case 3 : Inligne &= "X" & ASCII & Int(10 * Rnd()) + 0
                Case 4 : Inligne &= "Q" & ASCII
                Case Else : Inligne &= ASCII
            End Select
        Next i
        Return Inligne
    End Function

    ''' <summary>
    ''' Reverses EncryptTextA by reading the text in five-character groups, taking as many digits
    ''' after the tag as the tag letter says and subtracting the offset; the trailing padding digits
    ''' are skipped. Empty input returns an empty string.
    ''' </summary>
    Public Function DecryptTextA(ByVal Text As String) As String
        Const FirstChar As Integer = 1  'ES EL MISMO QUE USASTE PARA CIFRAR, UN NUMERO ENTERO
        Dim Desencriptado As String = String.Empty, DEtext As String = String.Empty
        Dim i As Integer, SumInligne As String
        ' Step 5 matches the fixed group width EncryptTextA produces for codes of one to four
        ' digits.
        For i = 1 To Len(Text) Step 5
            SumInligne = Mid(Text, i, 5)
            Select Case SumInligne.Substring(0, 1)
                Case "Z" : Desencriptado = Mid(SumInligne, 2, 1) : Desencriptado = Chr(CInt(Desencriptado) - FirstChar)
                ' For Y6637 this takes "66", subtracts 1 and yields Chr(65), which is 'A'.
                Case "Y" : Desencriptado = Mid(SumInligne, 2, 2) : Desencriptado = Chr(CInt(Desencriptado) - FirstChar)
                Case "X" : Desencriptado = Mid(SumInligne, 2, 3) : Desencriptado = Chr(CInt(Desencriptado) - FirstChar)
                Case "Q" : Desencriptado = Mid(SumInligne, 2, 4) : Desencriptado = Chr(CInt(Desencriptado) - FirstChar)
            End Select
            DEtext &= Desencriptado
        Next i
        Return DEtext
    End Function

    ''' <summary>
    ''' The commands make a new form when MapSession holds none, so a closed form is let go.
    ''' </summary>
    Private Sub AdminForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        ' The identity check leaves MapSession untouched when it already refers to a different
        ' form, so closing an old form cannot clear a newer one.
        If MapSession.ExtentHandler Is Me Then MapSession.ExtentHandler = Nothing
    End Sub

    ''' <summary>
    ''' Lists the focus map's feature layers as the source and target choices.
    ''' </summary>
    Private Sub AdminForm_Load(ByVal sender As Object, ByVal e As EventArgs)
        Dim pMap As IMap = pMxDoc.FocusMap
        For i As Integer = 0 To pMap.LayerCount - 1
            ' Only feature layers are offered, and each name goes to both lists in map order, so a
            ' name shared by two layers appears twice.
            If TypeOf pMap.Layer(i) Is IFeatureLayer Then
                SourceComboBox.Items.Add(pMap.Layer(i).Name)
                TargetComboBox.Items.Add(pMap.Layer(i).Name)
            End If
        Next
    End Sub

    Private Sub AdminForm_Resize(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub ListDomain_Click(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub ListSubtype_Click(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub FirstTab_Enter(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub SecondTab_Enter(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub AttributeGrid_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
    End Sub

    ''' <summary>
    ''' A tick counts at once: the commands call RefreshEdit before reading, which drops an edit
    ''' not yet committed.
    ''' </summary>
    Private Sub AttributeGrid_CellContentClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        ' Committing raises CellValueChanged for the checkbox cell straight away instead of when
        ' the cell loses focus.
        If AttributeGrid.IsCurrentCellDirty Then AttributeGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    Private Sub AttributeGrid_EditingControlShowing(ByVal sender As Object, ByVal e As DataGridViewEditingControlShowingEventArgs)
    End Sub

    Private Sub AttributeGrid_CellMouseUp(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs)
    End Sub

    Private Sub AttributeGrid_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
    End Sub

    Private Sub SecondButton_Click(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub FirstButton_Click(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub PasteToSelectedButton_Click(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' One row per attribute field of the source layer: its name as source field (column 0) and
    ''' as target field (1), the copy tick (2) and the value the commands read from a source
    ''' feature (3).
    ''' </summary>
    Private Sub SourceComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Rows from the previously chosen source are dropped first, so the grid always mirrors one
        ' layer.
        AttributeGrid.Rows.Clear()
        Dim pMap As IMap = pMxDoc.FocusMap
        For i As Integer = 0 To pMap.LayerCount - 1
            ' Layers are matched by display name; with Exit For below, the first feature layer of
            ' that name in map order supplies the fields.
            If TypeOf pMap.Layer(i) Is IFeatureLayer AndAlso pMap.Layer(i).Name = SourceComboBox.Text Then
                Dim pFields As IFields = CType(pMap.Layer(i), IFeatureLayer).FeatureClass.Fields
                For j As Integer = 0 To pFields.FieldCount - 1
                    ' Geometry and object ID fields get no row, so only ordinary attribute fields
                    ' can be ticked for copying.
                    If pFields.Field(j).Type <> esriFieldType.esriFieldTypeGeometry AndAlso pFields.Field(j).Type <> esriFieldType.esriFieldTypeOID Then
                        ' The target name starts equal to the source name, the tick starts
                        ' cleared, and the value cell stays empty until the commands read a source
                        ' feature.
                        AttributeGrid.Rows.Add(pFields.Field(j).Name, pFields.Field(j).Name, False, Nothing)
                    End If
                Next
                Exit For
            End If
        Next
    End Sub

    Private Sub VerTargetComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub TargetComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub TargetComboBox_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub TargetComboBox_Leave(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub VerSourceComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub FourthButton_Click(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub FifthButton_Click(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub AllowCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub PassTextBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
    End Sub

    Private Sub ItemList_Click(ByVal sender As Object, ByVal e As EventArgs)
    End Sub
End Class
End Namespace
