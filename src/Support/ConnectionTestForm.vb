Namespace Support
Partial Friend Class ConnectionTestForm

    ''' <summary>
    ''' The debugger attribute makes the debugger step over this constructor by default when Just My
    ''' Code is on.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        '此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        '在 InitializeComponent() 调用之后添加任何初始化。
        AddHandler FormClosed, AddressOf ConnectionTestForm_FormClosed
        ' Handlers are wired here with AddHandler instead of Handles clauses, so each runs once
        ' per event; adding a Handles clause as well would run it twice.
        AddHandler Load, AddressOf ConnectionTestForm_Load
        ' The buttons are created inside InitializeComponent, so their Click handlers can only be
        ' attached after it.
        AddHandler TestButton.Click, AddressOf TestButton_Click
        AddHandler ResetButton.Click, AddressOf ResetButton_Click
        AddHandler CancelButton.Click, AddressOf CancelButton_Click
        AddHandler OkButton.Click, AddressOf OkButton_Click
    End Sub

    Private Sub ConnectionTestForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
    End Sub

    Private Sub ConnectionTestForm_Load(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub TestButton_Click(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub ResetButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Empties only the server, TCP port and UDP port boxes whose names end in 2; no other
        ' control is reset here.
        ServerTextBox2.Text = ""
        TcpPortTextBox2.Text = ""
        UdpPortTextBox2.Text = ""
    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Cancel and OK both just close the form; neither sets DialogResult here.
        Me.Close()
    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub
End Class
End Namespace
