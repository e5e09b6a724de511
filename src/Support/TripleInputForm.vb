' Shows a modal dialog with three labelled text boxes and returns all three entries joined into
' one string. getModalResult fills the labels, default texts and title, optionally positions the
' form from an envelope's upper-left corner, and attaches it to the map application's window
' through MapSession. After ShowDialog returns, the boxes are read in order, first to third, and
' joined with the resource separator. The caller has to split the returned string back into three
' parts.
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
Friend Class TripleInputForm

#Region "Shared Variable"
    Private bIsOK As Boolean
    Private sInputType As String
    Private bIsInputMinus As Boolean
    Private sInputType2 As String
    Private bIsInputMinus2 As Boolean
    Private sInputType3 As String
    Private bIsInputMinus3 As Boolean

#End Region

    Public Sub New()

        MyBase.New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        AddHandler Me.FormClosed, AddressOf OnFormClosed
        AddHandler Me.KeyDown, AddressOf OnKeyDown

    End Sub


    ''' <summary>
    ''' The arguments come in three parallel groups (default, label text, type, minus flag), and
    ''' each group is applied to the first, second and third box in that order. The types and minus
    ''' flags are only stored in fields.
    ''' </summary>
    Public Function getModalResult(ByVal sTitle As String, ByVal sDefault As String, ByVal sDefault2 As String, ByVal sDefault3 As String, ByVal sPar As String, ByVal sPar2 As String, ByVal sPar3 As String, ByVal sType As String, ByVal sType2 As String, ByVal sType3 As String, ByVal bMinus As Boolean, ByVal bMinus2 As Boolean, ByVal bMinus3 As Boolean, ByVal pEnv As ESRI.ArcGIS.Geometry.IEnvelope) As String
        Dim ix As Integer
        Dim iy As Integer

        Dim iwidth As Integer
        Dim iheigth As Integer
        iwidth = Me.Width
        iheigth = Me.Height

        'ウィンドウが重ならないようフォームの位置を調整する
        Dim pAtClick As New EvdaTo.RensaVex()

        ' The form keeps its current location unless an envelope is given and
        ' TryComputeScreenPosition returns True with a position in ix and iy.
        If Not pEnv Is Nothing Then
            Dim pPoint As IPoint
            pPoint = pEnv.UpperLeft
            Dim bGetPos As Boolean
            bGetPos = pAtClick.TryComputeScreenPosition(pPoint, ix, iy, iwidth, iheigth)

            If bGetPos Then
                Me.Left = ix
                Me.Top = iy
            End If
        End If

        ' Labels and defaults are set before ShowDialog, since nothing in this form sets them
        ' while the dialog is open.
        FirstLabel.Text = sPar
        SecondLabel.Text = sPar2
        ThirdLabel.Text = sPar3
        FirstTextBox.Text = sDefault
        SecondTextBox.Text = sDefault2
        ThirdTextBox.Text = sDefault3
        Me.Text = sTitle

        sInputType = sType
        sInputType2 = sType2
        sInputType3 = sType3

        bIsInputMinus = bMinus
        bIsInputMinus2 = bMinus2
        bIsInputMinus3 = bMinus3

        '全般的なモーダルフォーム表示処理
        Dim pApp As IApplication
        Dim hApp As Integer
        ' MxApplication must be set: its hWnd is read with no check, so a missing application
        ' throws before the dialog appears.
        pApp = MapSession.MxApplication
        hApp = pApp.hWnd

        Dim hMe As IntPtr
        hMe = Me.Handle
        MapSession.SetWindowLong(hMe.ToInt32, -8, hApp)       'テキストボックスの結果を返した後にこのメソッド使用時にはこっちを

        Dim iMyresult As DialogResult
        ' The result of ShowDialog is not used. The three boxes are read the same way whichever
        ' way the form was closed.
        iMyresult = Me.ShowDialog()

        ' Five slots hold three entries with string 12401, the separator the caller splits on,
        ' between them. That separator typed inside a box cannot be told apart from a separator.
        Dim sRes(4) As String
        sRes(0) = FirstTextBox.Text
        sRes(1) = ResourceStrings.GetString(12401)
        sRes(2) = SecondTextBox.Text
        sRes(3) = ResourceStrings.GetString(12401)
        sRes(4) = ThirdTextBox.Text
        ' For example, entries "1", "2" and "3" with separator S give "1S2S3". Three empty boxes
        ' give "SS", which still splits into three empty parts.
        getModalResult = sRes(0) & sRes(1) & sRes(2) & sRes(3) & sRes(4)
        Me.Close()
    End Function

    ' Enter or Escape closes the dialog; the caller reads the entry however it closed.
    Private Overloads Sub OnKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Overloads Sub OnFormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
    End Sub
End Class
End Namespace
