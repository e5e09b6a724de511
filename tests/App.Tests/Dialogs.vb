Imports System.Reflection

''' <summary>
''' Answers the modal dialogs a command opens, as a person would (fill the controls, click a
''' button), and closes the message boxes it shows, keeping their text.
''' </summary>
Public NotInheritable Class Dialogs
    Private Shared ReadOnly s_answers As New List(Of KeyValuePair(Of Type, Action(Of Form)))
    Private Shared s_messageAnswers As New Queue(Of DialogResult)
    ''' <summary>The text of every message box shown since the last Reset.</summary>
    Public Shared ReadOnly Messages As New List(Of String)
    <ThreadStatic> Private Shared t_hooked As Boolean

    Private Sub New()
    End Sub

    ''' <summary>Forgets answers and messages, and starts watching on this thread.</summary>
    Public Shared Sub Reset()
        s_answers.Clear()
        s_messageAnswers.Clear()
        Messages.Clear()
        Hook()
    End Sub

    ''' <summary>The next dialog of type T that opens gets this answer.</summary>
    Public Shared Sub Answer(Of T As Form)(ByVal act As Action(Of T))
        Hook()
        s_answers.Add(New KeyValuePair(Of Type, Action(Of Form))(GetType(T), Sub(f) act(DirectCast(f, T))))
    End Sub

    ''' <summary>The next message box gets this button (others are closed: Cancel).</summary>
    Public Shared Sub AnswerMessage(ByVal result As DialogResult)
        Hook()
        s_messageAnswers.Enqueue(result)
    End Sub

    Private Shared Sub Hook()
        If t_hooked Then Exit Sub
        t_hooked = True
        AddHandler Application.Idle, AddressOf OnIdle
    End Sub

    Private Shared Sub OnIdle(ByVal sender As Object, ByVal e As EventArgs)
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Visible OrElse Not f.Modal Then Continue For
            Dim textField = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If textField IsNot Nothing Then
                Messages.Add(CStr(textField.GetValue(f)))
                Dim wanted = If(s_messageAnswers.Count > 0, s_messageAnswers.Dequeue(), DialogResult.Cancel)
                Dim buttons = TryCast(f.GetType().GetField("buttons", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), Button())
                Dim b = If(buttons, New Button() {}).FirstOrDefault(Function(x) x IsNot Nothing AndAlso x.DialogResult = wanted)
                If b IsNot Nothing Then b.PerformClick() Else f.Close()
                Continue For
            End If
            Dim i = s_answers.FindIndex(Function(a) a.Key.IsInstanceOfType(f))
            If i >= 0 Then
                Dim act = s_answers(i).Value
                s_answers.RemoveAt(i)
                act(f)
            End If
        Next
    End Sub

    ''' <summary>A control of a form by name, wherever it sits among the form's controls.</summary>
    Public Shared Function Find(Of T As Control)(ByVal f As Form, ByVal name As String) As T
        Return DirectCast(f.Controls.Find(name, True).First(), T)
    End Function
End Class
