Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Namespace Support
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

    Public Function EncryptTextA(ByVal Text As String) As String
        Const FirstChar As Integer = 1      'AQUI VA EL = A LO QUE DESEAS HACE EL CIFRADO
        Dim ASCII As String, Inligne As String = String.Empty
        Dim i As Integer
        For i = 1 To Len(Text)
            ASCII = Asc(Mid(Text, i, 1)) + FirstChar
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

    Public Function DecryptTextA(ByVal Text As String) As String
        Const FirstChar As Integer = 1  'ES EL MISMO QUE USASTE PARA CIFRAR, UN NUMERO ENTERO
        Dim Desencriptado As String = String.Empty, DEtext As String = String.Empty
        Dim i As Integer, SumInligne As String
        For i = 1 To Len(Text) Step 5
            SumInligne = Mid(Text, i, 5)
            Select Case SumInligne.Substring(0, 1)
                Case "Z" : Desencriptado = Mid(SumInligne, 2, 1) : Desencriptado = Chr(CInt(Desencriptado) - FirstChar)
                Case "Y" : Desencriptado = Mid(SumInligne, 2, 2) : Desencriptado = Chr(CInt(Desencriptado) - FirstChar)
                Case "X" : Desencriptado = Mid(SumInligne, 2, 3) : Desencriptado = Chr(CInt(Desencriptado) - FirstChar)
                Case "Q" : Desencriptado = Mid(SumInligne, 2, 4) : Desencriptado = Chr(CInt(Desencriptado) - FirstChar)
            End Select
            DEtext &= Desencriptado
        Next i
        Return DEtext
    End Function

End Class
End Namespace
