Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Namespace Support
''' <summary>
''' Returns two combo values as one string, placing itself near a map area when one is given.
''' </summary>
Friend Class ComboPromptForm
    '-----------------------------------------------------------------------
    '  Parametri form vari
    '-----------------------------------------------------------------------
    Private lStart As Long
    Private lStart2 As Long
    Private lEnd As Long
    Private lEnd2 As Long

    Public Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As Long) As Long
    
    '--------------------------------------------------------------------------
    'Return the text selected as result for the form
    '--------------------------------------------------------------------------
    Public Function getModalResult( _
    ByVal sTitle As String, _
    ByVal sDefault As String, _
    ByVal sDefault2 As String, _
    ByVal sPar As String, _
    ByVal sPar2 As String, _
    ByVal lStart As Long, _
    ByVal lEnd As Long, _
    ByVal lStart2 As Long, _
    ByVal lEnd2 As Long, _
    ByVal pEnv As ESRI.ArcGIS.Geometry.IEnvelope _
    ) As String

        '-----------------------------------------------------------------------
        'Variabili 
        '-----------------------------------------------------------------------
        Dim newLeft As Integer
        Dim newTop As Integer

        '-----------------------------------------------------------------------
        'Dimensione finestra 
        '-----------------------------------------------------------------------
        Dim clientWidth As Integer = Width
        Dim clientHeight As Integer = Height

        Dim hWndOwner As Integer
        Dim pApp As IApplication

        '-----------------------------------------------------------------------
        '  Posizione finestra
        '-----------------------------------------------------------------------
        Dim bOK As Boolean
        Dim clickPlacer As New EvdaTo.RensaVex
        ' With no envelope the form is not moved and keeps its starting position.
        If Not pEnv Is Nothing Then
            'Window position
            Dim pt As ESRI.ArcGIS.Geometry.IPoint
            pt = pEnv.UpperLeft
            ' The form's outer size is passed so the position can account for the whole window.
            bOK = clickPlacer.TryComputeScreenPosition(pt, newLeft, newTop, clientWidth, clientHeight)

            ' The computed position is applied only on success; otherwise the form stays where it
            ' was.
            If bOK Then
                Me.Left = newLeft
                Me.Top = newTop
            End If

        End If

        '-----------------------------------------------------------------------
        ' Setup del form
        '-----------------------------------------------------------------------
        Me.Lab1.Text = sPar
        Me.Lab2.Text = sPar2
        Me.Cmb1.Text = sDefault
        Me.Cmb2.Text = sDefault2
        Me.Text = sTitle
        ' The parameters share these field names, so Me is needed to store into the fields rather
        ' than the parameters.
        Me.lStart = lStart
        Me.lEnd = lEnd
        Me.lStart2 = lStart2
        Me.lEnd2 = lEnd2

        '-----------------------------------------------------------------------
        '  Recupero le informazioni per far si che il form appaia sopra!
        '-----------------------------------------------------------------------
        pApp = MapSession.MxApplication

        hWndOwner = pApp.hWnd

        '-----------------------------------------------------------------------
        ' Mostra il form
        '-----------------------------------------------------------------------
        MapSession.SetWindowLong(Me.Handle.ToInt32, -8, hWndOwner)
        Dim DR As System.Windows.Forms.DialogResult
        DR = Me.ShowDialog()

        ' The two values are joined by string 14865, the separator the callers split on, so that
        ' separator typed into either box would shift the split.
        getModalResult = Me.Cmb1.Text + ResourceStrings.GetString(14865) + Me.Cmb2.Text


        Me.Close()

    End Function

    ''' <summary>
    ''' The lists offer the whole numbers from lStart to lEnd and from lStart2 to lEnd2; the text
    ''' set from the defaults stays.
    ''' </summary>
    Private Sub ComboPromptForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        For l As Long = lStart To lEnd
            Cmb1.Items.Add(l.ToString)
        Next
        For l As Long = lStart2 To lEnd2
            Cmb2.Items.Add(l.ToString)
        Next
    End Sub


End Class
End Namespace
