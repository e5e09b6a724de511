' Shows a modal one-box dialog like the numeric one, but returns the entry as a String, checked
' according to the input type. The dialog is positioned from an optional envelope corner and
' attached to the map application's window through MapSession. It then blocks in ShowDialog, and
' the text box is read only after the form closes.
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
Friend Class TextInputForm

#Region "Shared Variable"
    Private bIsOK As Boolean
    Private sInputType As String
    Private bIsInputMinus As Boolean
#End Region

    Public Sub New()

        MyBase.New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        AddHandler Me.KeyDown, AddressOf OnKeyDown
        AddHandler Me.FormClosed, AddressOf OnFormClosed

    End Sub


    ''' <summary>
    ''' The title, default text and input settings are all stored before ShowDialog. The returned
    ''' string depends on sType and on what is left in ValueTextBox when the dialog closes.
    ''' </summary>
    Public Function getModalResult(ByVal sTitle As String, ByVal sDefault As String, ByVal sType As String, ByVal bMinus As Boolean, ByVal pEnv As ESRI.ArcGIS.Geometry.IEnvelope) As String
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

        ' The form moves only when an envelope is given and TryComputeScreenPosition returns True;
        ' otherwise its current location stands.
        If Not pEnv Is Nothing Then
            pPoint = pEnv.UpperLeft
            bGetPos = pAtClick.TryComputeScreenPosition(pPoint, ix, iy, iwidth, iheigth)

            If bGetPos Then
                Me.Left = ix
                Me.Top = iy
            End If
        End If

        Me.Text = sTitle
        ValueTextBox.Text = sDefault
        sInputType = sType
        bIsInputMinus = bMinus

        '全般的なモーダルフォーム表示処理
        Dim pApp As IApplication
        Dim hApp As Integer

        ' pApp.hWnd is read without a check, so MapSession.MxApplication must already be set when
        ' this is called.
        pApp = MapSession.MxApplication
        hApp = pApp.hWnd

        Dim hMe As IntPtr
        hMe = Me.Handle
        MapSession.SetWindowLong(hMe.ToInt32, -8, hApp)       'テキストボックスの結果を返した後にこのメソッド使用時にはこっちを

        Dim iMyresult As DialogResult
        iMyresult = Me.ShowDialog()
        Dim dRes As String
        ' With sType "Text", the box comes back exactly as typed, even empty. With any other
        ' sType, text that IsNumeric accepts comes back unconverted, and anything else is replaced
        ' by Messages(216). For example, "7" returns "7" and "x" returns Messages(216).
        If sInputType = "Text" Then
            dRes = ValueTextBox.Text
        ElseIf Not IsNumeric(ValueTextBox.Text) Then
            dRes = Messages(216)
        Else
            dRes = ValueTextBox.Text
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
