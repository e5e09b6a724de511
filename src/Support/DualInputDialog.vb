' Asks for two values in one modal form with two labelled text boxes. getModalResult fills in the
' labels, defaults and title and keeps the per-field type strings and flags in fields. It places
' the form by a map envelope, or else on the map handler's corner, and passes the ArcMap
' application window handle to SetWindowLong for this form. It then blocks in ShowDialog and
' returns both box texts joined into one string. OK, Enter and Escape all just close the form.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Namespace Support
Friend Class DualInputDialog
	
	Dim bModal As Boolean
	
	''' <summary>
	''' These hold the sType and bMinus arguments (sText1, bText1) and the sType2 and bMinus2
	''' arguments (sText2, bText2) from the last getModalResult call.
	''' </summary>
	Dim sText1 As String
	Dim bText1 As Boolean
	
	Dim sText2 As String
	Dim bText2 As Boolean

    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        AddHandler Me.KeyDown, AddressOf Me.DualInputDialog_KeyDown
        AddHandler Me.FormClosed, AddressOf Me.DualInputDialog_FormClosed
        AddHandler FirstTextBox.KeyPress, AddressOf Me.FirstTextBox_KeyPress
        AddHandler FirstTextBox.KeyDown, AddressOf Me.FirstTextBox_KeyDown
        AddHandler OkButton.Click, AddressOf Me.OkButton_Click
        AddHandler SecondTextBox.KeyPress, AddressOf Me.SecondTextBox_KeyPress
    End Sub

    ''' <summary>
    ''' Shows the form modally and returns both fields joined by string 12401, the separator its
    ''' callers split on, so that separator typed into a field makes the split ambiguous. The
    ''' fields are returned however the dialog was closed.
    ''' </summary>
    Function getModalResult(ByVal sTitle As String, ByVal sDefault As String, ByVal sDefault2 As String, ByVal sPar As String, ByVal sPar2 As String, ByVal sType As String, ByVal sType2 As String, ByVal bMinus As Boolean, ByVal bMinus2 As Boolean, ByVal pEnv As IEnvelope) As String
        Dim strReturn As String
        Dim iX As Integer
        Dim iY As Integer
        Dim iWidth As Integer = Me.Width
        Dim iHeight As Integer = Me.Height
        Dim newPos As New EvdaTo.RensaVex
        Dim up As IPoint
        Dim bPos As Boolean
        ' A given envelope takes precedence. Left and Top change only if TryComputeScreenPosition
        ' reports success, and a failed computation does not fall back to the map handler's
        ' position.
        If Not pEnv Is Nothing Then
            up = pEnv.UpperLeft
            bPos = newPos.TryComputeScreenPosition(up, iX, iY, iWidth, iHeight)
            If bPos = True Then
                Me.Left = iX
                Me.Top = iY
            End If
        Else
            ' Without an envelope, the form's top-left corner is copied from
            ' MapSession.MapHandler. It is left unchanged when no handler is set.
            If Not MapSession.MapHandler Is Nothing Then
                Me.Left = MapSession.MapHandler.Left
                Me.Top = MapSession.MapHandler.Top
            End If
        End If
        FirstLabel.Text = sPar
        SecondLabel.Text = sPar2
        Me.FirstTextBox.Text = sDefault
        Me.SecondTextBox.Text = sDefault2
        Me.Text = sTitle
        sText1 = sType
        sText2 = sType2
        bText1 = bMinus
        bText2 = bMinus2
        Dim IAP As IApplication
        IAP = MapSession.MxApplication
        Dim lngHWnd As Integer = IAP.hWnd
        ' Reading Handle forces the form's window to be created before ShowDialog, so
        ' SetWindowLong has a window to act on. It receives the application's hWnd, and its return
        ' value is not checked.
        Dim hwndthis As System.IntPtr = Me.Handle
        Dim lngReturn As Long = MapSession.SetWindowLong(hwndthis.ToInt32(), -8, lngHWnd)
        Me.ShowDialog()
        strReturn = FirstTextBox.Text & ResourceStrings.GetString(12401) & SecondTextBox.Text
        Me.Close()
        Return strReturn

    End Function

    ' Enter or Escape closes the dialog; the caller reads both fields however it closed.
    Private Sub DualInputDialog_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub DualInputDialog_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
    End Sub

    Private Sub FirstTextBox_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
    End Sub

    Private Sub FirstTextBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub

    Private Sub SecondTextBox_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
    End Sub
End Class
End Namespace
