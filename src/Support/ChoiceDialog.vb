' Asks the user for one line of text in a modal form. getModalResult fills in the title, the
' prompt label and the editable choice box with a default, and can move the form next to a map
' envelope. It then blocks in ShowDialog and returns the box's text. The OK button and the box's
' key handler both just close the form, so the returned text cannot tell a confirmed entry from a
' dismissed one.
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
Friend Class ChoiceDialog
    Dim sOptions As String

    Dim bPosition As Boolean
    Dim bState As Boolean

    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        AddHandler Me.Activated, AddressOf Me.ChoiceDialog_Activated
        AddHandler Me.FormClosed, AddressOf Me.ChoiceDialog_FormClosed
        AddHandler OkButton.Click, AddressOf Me.OkButton_Click
        AddHandler ChoiceBox.KeyPress, AddressOf Me.ChoiceBox_KeyPress
    End Sub

    Function getModalResult(ByVal sTitle As String, ByVal sPar As String, ByVal sDefault As String, ByVal pEnv As IEnvelope) As String
        Dim strReturn As String
        Dim iX As Integer, iY As Integer
        Dim bPos As Boolean
        ' The form's current size goes in with the envelope's upper-left corner. Left and Top
        ' change only when TryComputeScreenPosition reports success; otherwise the form keeps its
        ' existing position.
        Dim pNewPos As New EvdaTo.RensaVex
        If Not pEnv Is Nothing Then
            Dim iWidth As Integer = Me.Width
            Dim iHeight As Integer = Me.Height
            Dim up As IPoint
            up = pEnv.UpperLeft
            bPos = pNewPos.TryComputeScreenPosition(up, iX, iY, iWidth, iHeight)
            If bPos = True Then
                Me.Left = iX
                Me.Top = iY
            End If
        End If
        Me.Text = sTitle
        Me.PromptLabel.Text = sPar
        Me.ChoiceBox.Text = sDefault
        Me.ShowDialog()
        ' ShowDialog blocks until the form closes, so the box is read afterwards. Closing a modal
        ' form hides it rather than disposing it, which is why ChoiceBox still holds the typed
        ' text here.
        strReturn = Me.ChoiceBox.Text
        Me.Close()

        Return strReturn


    End Function

    Private Sub ChoiceDialog_Activated(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub ChoiceDialog_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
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
