' Shows a modal input dialog whose layout depends on a method kind, then returns the user's
' entries as one separator-joined string. getModalResult clears and refills the method list, and
' sets which controls show for one of three kinds (resources 5673, 21094, 67198). It then copies
' the defaults, labels and per-input type and minus flags into the form and blocks on ShowDialog.
' After the dialog closes, DoOKButton reads the controls back and builds the result, so both
' methods must recognise the same three kinds.
Namespace Support
Partial Friend Class InputDialog

    Private bDirectionState As Boolean
    Private bChanged As Boolean
    ''' <summary>
    ''' Type strings and minus flags for the three inputs, copied from the call before ShowDialog so
    ''' they are already set while the dialog is open.
    ''' </summary>
    Private sType1 As String
    Private bMinusEnable As Boolean
    Private m_sType2 As String
    Private bMinusEnable2 As Boolean
    Private m_sType3 As String
    Private bMinusEnable3 As Boolean

    ''' <summary>
    ''' Returns an empty string, without showing the form, when sMethod matches none of the three
    ''' kinds; otherwise it returns the string DoOKButton builds after the user closes the dialog.
    ''' </summary>
    Public Function getModalResult(ByVal sTitle As String, ByVal sDefault As String, ByVal sDefault2 As String, _
                            ByVal sPar As String, ByVal sPar2 As String, ByVal sType As String, ByVal sType2 As String, _
                            ByVal bMinus As Boolean, ByVal bMinus2 As Boolean, ByVal sMethod As String, _
                            ByVal sSubMethod As String, ByVal bLeft As Boolean, ByVal sDefault3 As String, _
                            ByVal sPar3 As String, ByVal sType3 As String, ByVal bMinus3 As Boolean) As String

        Dim oldW As Double = Me.Width
        Dim oldH As Double = Me.Height

        ' Cleared first so a reused form does not keep items from an earlier call.
        MethodList.Items.Clear()

        ' Single-course kind: only the first two inputs show, with four methods; SingleLabel
        ' appears only when the first label is resource 68025.
        If sMethod = ResourceStrings.GetString(5673) Then

            LeftOption.Visible = False
            RightOption.Visible = False
            ThirdLabelText.Visible = False
            ThirdInput.Visible = False

            MethodList.Items.Add(ResourceStrings.GetString(66688))
            MethodList.Items.Add(ResourceStrings.GetString(68128))
            MethodList.Items.Add(ResourceStrings.GetString(68157))
            MethodList.Items.Add(ResourceStrings.GetString(68168))

            If sPar = ResourceStrings.GetString(68025) Then
                SingleLabel.Visible = True
            Else
                SingleLabel.Visible = False
            End If

            CaptionLabel.Visible = False

        ElseIf sMethod = ResourceStrings.GetString(21094) Then 'all options
            CaptionLabel.Visible = True
            SingleLabel.Visible = False
            LeftOption.Visible = True
            RightOption.Visible = True
            ThirdLabelText.Visible = True
            ThirdInput.Visible = True

            MethodList.Items.Add(ResourceStrings.GetString(68175))
            MethodList.Items.Add(ResourceStrings.GetString(68198))
            MethodList.Items.Add(ResourceStrings.GetString(68217))
            MethodList.Items.Add(ResourceStrings.GetString(68242))
            MethodList.Items.Add(ResourceStrings.GetString(68261))
            MethodList.Items.Add(ResourceStrings.GetString(68282))

            'end of options
        ElseIf sMethod = ResourceStrings.GetString(67198) Then 'SOME options change
            CaptionLabel.Visible = False
            SingleLabel.Visible = False
            LeftOption.Visible = True
            RightOption.Visible = True
            ThirdLabelText.Visible = False
            ThirdInput.Visible = False

            MethodList.Items.Add(ResourceStrings.GetString(68175))
            MethodList.Items.Add(ResourceStrings.GetString(68198))
            MethodList.Items.Add(ResourceStrings.GetString(68217))
            MethodList.Items.Add(ResourceStrings.GetString(68242))
            MethodList.Items.Add(ResourceStrings.GetString(68261))
            MethodList.Items.Add(ResourceStrings.GetString(68282))

        Else
            ' Unknown kind: the form is closed unshown and the caller gets an empty string.
            getModalResult = ""
            Me.Close()
            Exit Function
        End If

        ' Exactly one side option ends up checked, Right whenever bLeft is False.
        If bLeft = True Then
            LeftOption.Checked = True
            RightOption.Checked = False
        Else
            RightOption.Checked = True
            LeftOption.Checked = False
        End If

        MethodList.Text = sSubMethod
        Me.Text = sTitle
        FirstInput.Text = sDefault
        SecondInput.Text = sDefault2
        ThirdInput.Text = sDefault3
        FirstLabelText.Text = sPar
        SecondLabelText.Text = sPar2
        ThirdLabelText.Text = sPar3
        sType1 = sType
        m_sType2 = sType2
        m_sType3 = sType3
        bMinusEnable = bMinus
        bMinusEnable2 = bMinus2
        bMinusEnable3 = bMinus3

        Dim lWndStyl As Long
        lWndStyl = MapSession.SetWindowLong(Me.Handle.ToInt32, -8, MapSession.MapHandler.Handle.ToInt32)
        ' The dialog opens at the map handler's top-left corner; ShowDialog blocks until it is
        ' closed.
        Me.Top = MapSession.MapHandler.Top
        Me.Left = MapSession.MapHandler.Left
        Me.ShowDialog()

        ' Runs after the dialog closes, so the user's edits, not the defaults, go into the result.
        getModalResult = DoOKButton(sMethod)

        Me.Close()

    End Function

    ''' <summary>
    ''' The course the dialog holds, as the traverse window reads it (GeometryHelper): fields split
    ''' by resource 20923 holding sMethod (the kind), the chosen method, the first value, the
    ''' second value's name and the second value; a curve adds the third value's name, the third
    ''' value (its tangent direction) and the side, a tangent curve the side. The left side is
    ''' resource 21474, the side the curve builders turn counter-clockwise to. Empty for another
    ''' kind.
    ''' </summary>
    Private Function DoOKButton(ByVal sMethod As String) As String
        ' Example with separator S: kind K, method M, first value 10, second label L and second
        ' value 5 give K S M S 10 S L S 5; the first label is never included.
        Dim sSep As String = ResourceStrings.GetString(20923)
        Dim sCourse As String = sMethod & sSep & MethodList.Text & sSep & FirstInput.Text & sSep & SecondLabelText.Text & sSep & SecondInput.Text
        Dim sSide As String
        ' Left is written as resource 21474, while right is the right option's own caption; if
        ' Left is not checked, the right caption is used.
        If LeftOption.Checked Then sSide = ResourceStrings.GetString(21474) Else sSide = RightOption.Text
        ' Must test the same kinds as getModalResult; a kind added there but not here returns an
        ' empty string.
        If sMethod = ResourceStrings.GetString(5673) Then
            Return sCourse
        ElseIf sMethod = ResourceStrings.GetString(21094) Then
            ' Only the all-options kind appends the third label, the third value and the side; the
            ' other two-side kind appends just the side.
            Return sCourse & sSep & ThirdLabelText.Text & sSep & ThirdInput.Text & sSep & sSide
        ElseIf sMethod = ResourceStrings.GetString(67198) Then
            Return sCourse & sSep & sSide
        End If
        Return ""
    End Function

End Class
End Namespace
