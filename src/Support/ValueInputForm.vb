' Shows a modal dialog with a message, a value, a second message and one text box, and returns
' what was typed as a Double. getModalResult fills the labels and default text, optionally moves
' the form to an envelope's upper-left corner, and attaches it to the map application's window
' through MapSession. It then blocks in ShowDialog and converts the box afterwards.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.CatalogUI
Imports System.Math

Namespace Support
Friend Class ValueInputForm

#Region "Shared Variable"
    Private bIsOK As Boolean
    Private sInputType As String
    Private bIsInputMinus As Boolean
#End Region

    Public Sub New()

        MyBase.New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        AddHandler Me.FormClosed, AddressOf OnFormClosed
        AddHandler Me.KeyDown, AddressOf OnKeyDown

    End Sub


    ''' <summary>
    ''' sVal is shown only in ValueLabel; the text box starts with sDefault instead. So the value
    ''' displayed and the value returned can differ, unless the user types the shown value.
    ''' </summary>
    Public Function getModalResult(ByVal sTitle As String, ByVal sMsg As String, ByVal sVal As String, ByVal sMsg2 As String, ByVal sDefault As String, ByVal sType As String, ByVal bMinus As Boolean, ByVal pEnv As ESRI.ArcGIS.Geometry.IEnvelope) As Double
        Dim ix As Integer
        Dim iy As Integer

        Dim iwidth As Integer
        iwidth = Me.Width
        Dim iheigth As Integer
        iheigth = Me.Height

        'ウィンドウが重ならないようフォームの位置を調整する
        Dim pAtClick As New EvdaTo.RensaVex()
        Dim bGetPos As Boolean
        Dim pPoint As IPoint

        ' Left and Top change only when an envelope is given and TryComputeScreenPosition returns
        ' True; otherwise the form stays where it is.
        If Not pEnv Is Nothing Then
            pPoint = pEnv.UpperLeft
            bGetPos = pAtClick.TryComputeScreenPosition(pPoint, ix, iy, iwidth, iheigth)

            If bGetPos Then
                Me.Left = ix
                Me.Top = iy
            End If
        End If

        ' MessageLabel, ValueLabel and SecondMessageLabel take sMsg, sVal and sMsg2 in that order.
        MessageLabel.Text = sMsg
        ValueLabel.Text = sVal
        SecondMessageLabel.Text = sMsg2
        ValueTextBox.Text = sDefault
        Me.Text = sTitle
        ValueTextBox.Text = sDefault
        sInputType = sType
        bIsInputMinus = bMinus

        '全般的なモーダルフォーム表示処理
        Dim pApp As IApplication
        Dim hApp As Integer

        ' MapSession.MxApplication must be set, since its hWnd is read without a check before the
        ' dialog opens.
        pApp = MapSession.MxApplication
        hApp = pApp.hWnd

        Dim hMe As IntPtr
        hMe = Me.Handle
        ' Handle is read just above, which creates the form's window if needed, so SetWindowLong
        ' acts on a real window before ShowDialog shows it.
        MapSession.SetWindowLong(hMe.ToInt32, -8, hApp)       'テキストボックスの結果を返した後にこのメソッド使用時にはこっちを

        Me.ShowDialog()
        Dim dRes As Double
        ' Text that IsNumeric rejects, an empty box included, becomes 0. For example, "3.5"
        ' returns 3.5 and "x" returns 0, so the caller cannot tell a typed 0 from an invalid
        ' entry.
        If Not IsNumeric(ValueTextBox.Text) Then
            dRes = 0
        Else
            dRes = CDbl(ValueTextBox.Text)
        End If
        Me.Close()
        Return dRes

    End Function


    ' Enter or Escape closes the dialog; the caller reads the entry however it closed.
    Private Overloads Sub OnKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Overloads Sub OnFormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
    End Sub
End Class
End Namespace
