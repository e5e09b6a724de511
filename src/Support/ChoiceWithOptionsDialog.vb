' Works like the plain choice dialog but also takes an options string. getModalResult stores that
' string in a field before ShowDialog, and the Activated handler, which runs once the form is on
' screen, adds it to the box's drop-down list. Positioning, prompt and return value are handled
' the same way, and the box text is returned whatever closed the form.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI




Namespace Support
Friend Class ChoiceWithOptionsDialog
	
	Dim sOptions As String

    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        AddHandler Me.FormClosed, AddressOf Me.ChoiceWithOptionsDialog_FormClosed
        AddHandler Me.Activated, AddressOf Me.ChoiceWithOptionsDialog_Activated
        AddHandler OkButton.Click, AddressOf Me.OkButton_Click
        AddHandler ChoiceBox.KeyPress, AddressOf Me.ChoiceBox_KeyPress
    End Sub

    Function getModalResult(ByVal sTitle As String, ByVal sPar As String, ByVal sDefault As String, ByVal pEnv As IEnvelope, ByVal sOptions As String) As String
        Dim strReturn As String
        Dim iX As Integer, iY As Integer
        Dim bPos As Boolean
        Dim newPos As New EvdaTo.RensaVex
        ' This must be set before ShowDialog, because the Activated handler that reads the field
        ' runs only once the form is shown. The parameter has the same name as the field, hence
        ' Me.
        Me.sOptions = sOptions
        If Not pEnv Is Nothing Then
            Dim iWidth As Integer = Me.Width
            Dim iHeight As Integer = Me.Height
            Dim up As IPoint
            up = pEnv.UpperLeft
            bPos = newPos.TryComputeScreenPosition(up, iX, iY, iWidth, iHeight)
            If bPos = True Then
                Me.Left = iX
                Me.Top = iY
            End If
        End If
        Me.Text = sTitle
        Me.PromptLabel.Text = sPar
        Me.ChoiceBox.Text = sDefault
        Me.ShowDialog()
        strReturn = Me.ChoiceBox.Text
        Me.Close()
        Return strReturn


    End Function

    ''' <summary>
    ''' Offers the options the caller passed as a choice in the box; typed text counts as well.
    ''' </summary>
    Private Sub ChoiceWithOptionsDialog_Activated(ByVal sender As Object, ByVal e As EventArgs)
        ' The whole string becomes one list item and is not split. Len of Nothing is 0, so an
        ' empty or missing string adds nothing. The Contains check keeps Activated, which fires
        ' each time the form regains focus, from adding the same item twice.
        If Len(sOptions) > 0 AndAlso Not ChoiceBox.Items.Contains(sOptions) Then ChoiceBox.Items.Add(sOptions)
    End Sub

    Private Sub ChoiceWithOptionsDialog_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub

    ' Enter or Escape closes the dialog; the caller reads the box however it closed.
    Private Sub ChoiceBox_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        If e.KeyChar = ChrW(Keys.Enter) OrElse e.KeyChar = ChrW(Keys.Escape) Then Me.Close()
    End Sub
End Class
End Namespace
