Imports ESRI.ArcGIS.Geometry

Namespace Support
Partial Friend Class PromptDialog

#Region "Class Members"

    Private sSelectionString As String
    Private bUseCurrentValue As Boolean
    Private bRemoveCurrentEdits As Boolean
#End Region

    Public Sub New()
        InitializeComponent()
        AddHandler Me.Activated, AddressOf PromptDialog_Activated
        AddHandler Me.FormClosed, AddressOf PromptDialog_FormClosed
        AddHandler OkButton.Click, AddressOf OkButton_Click
        AddHandler ValueCombo.KeyPress, AddressOf ValueCombo_KeyPress
    End Sub

    ' Liefert variablen Wert als Ergebnis zurück
    Public Function getModalResult(ByVal sTitle As String, ByVal sPar As String, ByVal sDefault As String, ByVal pEnv As ESRI.ArcGIS.Geometry.IEnvelope, ByVal sTyp As String, ByVal bUseCurrent As [Boolean], ByVal bRemoveCurrent As [Boolean]) As String

        ' wenn Point und Envelope vorhanden, wird die Form beim click am Point platziert
        Dim mX, mY As Integer

        sSelectionString = sTyp
        bUseCurrentValue = bUseCurrent
        bRemoveCurrentEdits = bRemoveCurrent

        Dim mForm As New EvdaTo.RensaVex()

        ' Without an envelope the dialog keeps its default position; with one, its upper-left
        ' corner is the anchor for placement.
        If Not pEnv Is Nothing Then
            Dim mW As Integer = Me.Width
            Dim mH As Integer = Me.Height
            Dim pp As IPoint = pEnv.UpperLeft
            ' Only a True result moves the dialog; otherwise it stays at its default place.
            If mForm.TryComputeScreenPosition(pp, mX, mY, mW, mH) Then
                Me.Left = mX
                Me.Top = mY
            End If
        End If

        Me.Text = sTitle

        PromptLabel.Text = sPar
        ValueCombo.Text = sDefault

        ' ShowDialog blocks until the dialog closes, and the combo text is read afterwards, so
        ' typed text counts as well as a picked entry.
        Call Me.ShowDialog()
        getModalResult = ValueCombo.Text

        Me.Close()

    End Function


    ' Lists the focus map's layers in the box, once; a typed name or path counts as well.
    Private Sub PromptDialog_Activated(ByVal sender As Object, ByVal e As EventArgs)
        If ValueCombo.Items.Count > 0 Then Exit Sub
        Dim pMap As ESRI.ArcGIS.Carto.IMap = CType(CType(MapSession.MxApplication, ESRI.ArcGIS.Framework.IApplication).Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
        For i As Integer = 0 To pMap.LayerCount - 1
            ValueCombo.Items.Add(pMap.Layer(i).Name)
        Next
    End Sub

    Private Sub PromptDialog_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub

    ' Enter or Escape closes the dialog; the caller reads the box however it closed.
    Private Sub ValueCombo_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        If e.KeyChar = ChrW(Keys.Enter) OrElse e.KeyChar = ChrW(Keys.Escape) Then Me.Close()
    End Sub
End Class
End Namespace
