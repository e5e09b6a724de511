Namespace Support
''' <summary>
''' The settings dialog: one tab per group of settings, each setting under its own name. OK writes
''' the boxes back into the settings, keeps the open tab in CurTab and saves; Cancel saves nothing.
''' </summary>
Friend Class SettingsForm

    ''' <summary>
    ''' Each group is a tab caption followed by the settings it shows, in the order the tools use
    ''' them: node, arrow, duplicate, overlap and gap, vertex drawing, smoothing, generalizing and
    ''' densifying, offsets, editing and COGO.
    ''' </summary>
    Private Shared ReadOnly s_groups As String()() = { _
        New String() {"Nodes", "bDrawRegular", "bDrawDangles", "bDrawPseudo", "RegularColor", "DangleColor", "PseudoColor", "NodeMarker", "NodeSize", "MaxNodes", "bTrueCoords"}, _
        New String() {"Arrows", "ArrowsColor", "ArrowsSize", "ArrowsLocation", "MaxArrows"}, _
        New String() {"Duplicates", "DupColor", "DupWidth", "MaxDups"}, _
        New String() {"Overlaps and gaps", "OverFillColor", "OverOutColor", "OverOutlineWidth", "GapFillColor", "GapOutColor", "GapOutlineWidth", "Map_Topology", "Gaps_Method"}, _
        New String() {"Vertices", "VertexColor", "VertexMarker", "VertexSize", "MaxVertices", "VerticesLayer"}, _
        New String() {"Smoothing", "BezierSmoothness", "BezierParEach", "BSmoothness", "BFreedom", "BParEach", "TSmoothness", "TTension", "TParEach"}, _
        New String() {"Generalize and densify", "GenTol", "GenParEach", "DenTol1", "DenTol2", "DenParEach", "DenATol1", "DenATol2", "DenAParEach"}, _
        New String() {"Offset", "OffDist", "OffCopies", "OffParEach", "OffMit", "OffBev", "OffRound"}, _
        New String() {"Editing", "AddressOver", "Fuzzy", "Priority", "Reshape_Priority", "Pl_PolylineAction", "Pl_PolygonAction", "Polyline_To_Polygon", _
            "Extend_Action", "Chamfer", "Fillet", "PieRadius", "PieAngle", "PieDir", "True_Arcs", "Buffer_Distance", "DangleTol", "PseudoField", _
            "AngleTolerance", "Selection_Layer", "Source_Layer"}, _
        New String() {"COGO", "cogoLinPrec", "cogoAngPrec", "cogoDirType", "cogoDirUnits"}}

    Private ReadOnly m_editors As New List(Of Control)

    Public Sub New()
        MyBase.New()
        InitializeComponent()

        ' A check box for a yes/no setting, a text box holding the invariant text of any other.
        For Each group As String() In s_groups
            Dim page As New TabPage(group(0))
            Dim table As New TableLayoutPanel
            table.ColumnCount = 2
            table.AutoSize = True
            table.Dock = DockStyle.Top
            page.AutoScroll = True
            For i As Integer = 1 To group.Length - 1
                Dim caption As New Label
                caption.AutoSize = True
                caption.Anchor = AnchorStyles.Left
                caption.Text = group(i)
                Dim value As Object = SettingsAccessor.Settings(group(i))
                Dim editor As Control
                If TypeOf value Is Boolean Then
                    editor = New CheckBox
                    CType(editor, CheckBox).Checked = CBool(value)
                Else
                    editor = New TextBox
                    editor.Width = 180
                    editor.Text = System.ComponentModel.TypeDescriptor.GetConverter(value).ConvertToInvariantString(value)
                End If
                editor.Name = group(i)
                table.Controls.Add(caption)
                table.Controls.Add(editor)
                m_editors.Add(editor)
            Next
            page.Controls.Add(table)
            tabCon.TabPages.Add(page)
            cmbNORTENIXTable.Items.Add(group(0))
        Next
        cmbNORTENIXTable.SelectedIndex = 0
    End Sub

    Private Sub cmbNORTENIXTable_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbNORTENIXTable.SelectedIndexChanged
        tabCon.SelectedIndex = cmbNORTENIXTable.SelectedIndex
    End Sub

    Private Sub tabCon_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tabCon.SelectedIndexChanged
        cmbNORTENIXTable.SelectedIndex = tabCon.SelectedIndex
    End Sub

    ''' <summary>
    ''' A value that does not read as its setting's type is reported and the dialog stays open;
    ''' nothing is saved then.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Dim values As New List(Of Object)
        Try
            For Each editor As Control In m_editors
                If TypeOf editor Is CheckBox Then
                    values.Add(CType(editor, CheckBox).Checked)
                Else
                    Dim sType As Type = SettingsAccessor.Settings(editor.Name).GetType()
                    values.Add(System.ComponentModel.TypeDescriptor.GetConverter(sType).ConvertFromInvariantString(editor.Text))
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try
        For i As Integer = 0 To m_editors.Count - 1
            SettingsAccessor.Settings(m_editors(i).Name) = values(i)
        Next
        SettingsAccessor.Settings.CurTab = tabCon.SelectedIndex
        SettingsAccessor.Settings.Save()
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
End Namespace
