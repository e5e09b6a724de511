' Stand-in for the ArcMap program: its main window. The map drawn plainly, the extension's toolbars
' and menus, the Commands list (as the Customize dialog lists them), the Editor menu and the host's
' own selection and zoom. Mouse and keys go to the current tool in pixels of the map window.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.SystemUI
Imports ArcMapHost

Public Class MainForm
    Inherits Form

    ''' <summary>The map window: double-buffered, takes the focus and every key.</summary>
    Private Class MapPanel
        Inherits Panel
        Public Sub New()
            DoubleBuffered = True
            SetStyle(ControlStyles.Selectable, True)
            BackColor = Color.White
        End Sub
        Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
            Return True
        End Function
    End Class

    Public ReadOnly Session As HostSession
    Private ReadOnly m_map As New MapPanel() With {.Dock = DockStyle.Fill}
    Private ReadOnly m_bars As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True}
    Private ReadOnly m_commands As New TreeView() With {.Dock = DockStyle.Fill, .Sorted = True, .ShowNodeToolTips = True}
    Private ReadOnly m_status As New ToolStripStatusLabel()
    Private ReadOnly m_editor As New ToolStripMenuItem("Editor")
    Private ReadOnly m_selectTool As New ToolStripMenuItem("Select Features")
    ''' <summary>
    ''' Enabled is polled once a second by this timer, and also after a tool or bar change. ArcMap
    ''' refreshes command states while it idles, so here a state change can show up to a second
    ''' late.
    ''' </summary>
    Private ReadOnly m_timer As New Timer() With {.Interval = 1000}
    Private m_tool As BaseTool
    Private m_hostSelect As Boolean
    Private m_pressed As Boolean
    Private m_pressAt As System.Drawing.Point
    ''' <summary>While a rubber band follows the mouse: the pixels of the drag so far.</summary>
    Private m_track As List(Of System.Drawing.Point)
    Private m_trackDone As Boolean

    Public Sub New()
        Text = "ArcMap"
        Size = New Size(1100, 750)
        Session = New HostSession(m_map)
        Session.Application.Window = Me
        Tracking.Interactive = AddressOf Track

        Dim split As New SplitContainer() With {.Dock = DockStyle.Fill}
        split.Panel1.Controls.Add(m_map)
        split.Panel2.Controls.Add(m_commands)
        split.Panel2.Controls.Add(New Label() With {.Text = "Commands", .Dock = DockStyle.Top, .Height = 18})
        Dim status As New StatusStrip()
        status.Items.Add(m_status)
        Dim menu As New MenuStrip()
        menu.Items.Add(m_editor)
        Dim selection As New ToolStripMenuItem("Selection")
        selection.DropDownItems.Add(m_selectTool)
        selection.DropDownItems.Add("Clear Selected Features", Nothing, Sub() Guarded(Sub()
                                                                                          Session.Map.ClearSelection()
                                                                                          Session.Map.SelectionChanged()
                                                                                      End Sub))
        menu.Items.Add(selection)
        Dim view As New ToolStripMenuItem("View")
        view.DropDownItems.Add("Full Extent", Nothing, Sub() Guarded(Sub()
                                                                         Session.ZoomToFullExtent()
                                                                         Session.Map.Refresh()
                                                                     End Sub))
        menu.Items.Add(view)
        Controls.Add(split)
        Controls.Add(m_bars)
        Controls.Add(status)
        Controls.Add(menu)
        MainMenuStrip = menu
        split.SplitterDistance = 800

        AddHandler m_selectTool.Click, AddressOf PickHostSelect
        AddHandler m_editor.DropDownOpening, AddressOf EditorOpening
        AddHandler m_map.Paint, AddressOf MapPaint
        AddHandler m_map.Resize, Sub() m_map.Invalidate()
        AddHandler m_map.MouseDown, AddressOf MapMouseDown
        AddHandler m_map.MouseMove, AddressOf MapMouseMove
        AddHandler m_map.MouseUp, AddressOf MapMouseUp
        AddHandler m_map.DoubleClick, Sub() If ToolLive() Then Guarded(Sub() m_tool.OnDblClick())
        AddHandler m_map.KeyDown, Sub(s, e) If ToolLive() Then Guarded(Sub() m_tool.OnKeyDown(e.KeyCode, ShiftOf()))
        AddHandler m_map.KeyUp, Sub(s, e) If ToolLive() Then Guarded(Sub() m_tool.OnKeyUp(e.KeyCode, ShiftOf()))
        AddHandler m_commands.NodeMouseClick, AddressOf CommandClicked
        AddHandler Session.Map.RefreshRequested, Sub() m_map.Invalidate()
        AddHandler Session.Application.CurrentToolChanged, AddressOf ToolChanged
        AddHandler DirectCast(Session.Application.StatusBar, ESRI.ArcGIS.esriSystem.StatusBar).MessageChanged, Sub(pane, message) m_status.Text = message
        AddHandler CommandBars.ItemsChanged, AddressOf BarsChanged
        AddHandler m_timer.Tick, Sub() UpdateStates()
        AddHandler FormClosed, Sub() RemoveHandler CommandBars.ItemsChanged, AddressOf BarsChanged
    End Sub

    ''' <summary>Fills the window once the layers are open and the extension is loaded.</summary>
    Public Sub Build()
        Dim start As New ToolStripMenuItem("Start Editing")
        Dim target As New ToolStripMenuItem("Target Layer")
        For i = 0 To Session.Map.LayerCount - 1
            Dim layer = TryCast(Session.Map.Layer(i), FeatureLayer)
            If layer Is Nothing Then Continue For
            start.DropDownItems.Add(layer.Name, Nothing, Sub() Guarded(Sub() Session.StartEditing(layer)))
            target.DropDownItems.Add(New ToolStripMenuItem(layer.Name, Nothing, Sub() Guarded(Sub() Session.Editor.SetCurrentLayer(layer, 0))) With {.Tag = layer})
        Next
        m_editor.DropDownItems.Add(start)
        m_editor.DropDownItems.Add(target)
        m_editor.DropDownItems.Add("Save Edits", Nothing, Sub() Guarded(AddressOf SaveEdits))
        m_editor.DropDownItems.Add("Stop Editing", Nothing, Sub() Guarded(AddressOf StopEditing))
        BuildBars()
        BuildCommands()
        UpdateStates()
        m_timer.Start()
    End Sub

    ''' <summary>Runs a call into the extension; what it throws is shown, not fatal.</summary>
    Private Sub Guarded(ByVal action As Action)
        Try
            action()
        Catch ex As Exception
            MessageBox.Show(Me, ex.ToString(), Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Shared Function IsEnabled(ByVal c As BaseCommand) As Boolean
        Try
            Return c.Enabled
        Catch
            Return False
        End Try
    End Function

    Private Shared Function Title(ByVal c As BaseCommand, ByVal t As Type) As String
        Return If(String.IsNullOrEmpty(c.Caption), t.Name, c.Caption)
    End Function

    Private Shared Function Title(ByVal bar As CommandBar) As String
        Return If(String.IsNullOrEmpty(bar.Caption), bar.Name, bar.Caption)
    End Function

    ' ---- Bars and the Commands list ----

    Private Sub BarsChanged()
        If IsHandleCreated Then BeginInvoke(New MethodInvoker(AddressOf BuildBars))
    End Sub

    ''' <summary>One strip per bar; a menu class shows as a drop-down of its items.</summary>
    Private Sub BuildBars()
        m_bars.Controls.Clear()
        For Each bar In DirectCast(Session.Document.CommandBars, CommandBars).Bars
            Dim strip As New ToolStrip() With {.Dock = DockStyle.None, .GripStyle = ToolStripGripStyle.Hidden}
            If TypeOf bar.Command Is BaseMenu Then
                Dim drop As New ToolStripMenuItem(Title(bar))
                AddItems(drop.DropDownItems, bar, False)
                strip.Items.Add(drop)
            Else
                strip.Items.Add(New ToolStripLabel(Title(bar)) With {.ForeColor = SystemColors.GrayText})
                AddItems(strip.Items, bar, True)
            End If
            m_bars.Controls.Add(strip)
        Next
        UpdateStates()
    End Sub

    ''' <summary>A bar's items: buttons on a toolbar, menu items in a drop-down.</summary>
    Private Sub AddItems(ByVal items As ToolStripItemCollection, ByVal bar As CommandBar, ByVal buttons As Boolean)
        For Each item In bar.Items
            If item.Group AndAlso items.Count > 0 Then items.Add(New ToolStripSeparator())
            Dim nested = TryCast(item, CommandBar)
            Dim c = TryCast(item.Command, BaseCommand)
            If nested IsNot Nothing Then
                Dim drop As New ToolStripMenuItem(Title(nested))
                AddItems(drop.DropDownItems, nested, False)
                items.Add(drop)
            ElseIf c IsNot Nothing Then
                Dim it = item
                Dim button As ToolStripItem = If(buttons, New ToolStripButton(Title(c, item.Type)), CType(New ToolStripMenuItem(Title(c, item.Type)), ToolStripItem))
                button.Tag = c
                button.ToolTipText = c.Tooltip
                AddHandler button.Click, Sub() Run(it)
                items.Add(button)
            End If
        Next
    End Sub

    ''' <summary>Every command and tool class of the extension, by category.</summary>
    Private Sub BuildCommands()
        m_commands.BeginUpdate()
        For Each t In CommandRegistry.Types.Where(Function(x) GetType(BaseCommand).IsAssignableFrom(x))
            Dim node As New TreeNode(t.Name)
            Dim category = ""
            Try
                Dim c = DirectCast(CommandRegistry.Instance(t, Session.Application), BaseCommand)
                node.Tag = t
                category = c.Category
                node.Text = Title(c, t) & "  [" & t.Name & "]"
                node.ToolTipText = c.Tooltip
            Catch ex As Exception
                node.ToolTipText = ex.Message
            End Try
            If String.IsNullOrEmpty(category) Then category = "(none)"
            Dim parent = m_commands.Nodes(category)
            If parent Is Nothing Then parent = m_commands.Nodes.Add(category, category)
            parent.Nodes.Add(node)
        Next
        m_commands.EndUpdate()
    End Sub

    Private Sub CommandClicked(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs)
        Dim t = TryCast(e.Node.Tag, Type)
        If t IsNot Nothing AndAlso e.Button = MouseButtons.Left Then Run(Session.ItemFor(t))
    End Sub

    ''' <summary>A click on a command runs it; a tool also becomes the current tool. Disabled ones do nothing.</summary>
    Private Sub Run(ByVal item As CommandItem)
        Dim c = TryCast(item.Command, BaseCommand)
        If c Is Nothing OrElse Not IsEnabled(c) Then Exit Sub
        Guarded(Sub()
                    c.OnClick()
                    If TypeOf c Is IToolControl Then ShowToolControl(DirectCast(c, IToolControl))
                    If TypeOf c Is BaseTool Then Session.Application.CurrentTool = item
                End Sub)
    End Sub

    ''' <summary>ArcMap embeds a tool control's window on its bar; here the panel that holds that
    ''' window is shown beside the map.</summary>
    Private Sub ShowToolControl(ByVal c As IToolControl)
        Dim w = Control.FromHandle(New IntPtr(c.hWnd))
        Dim panel = If(TypeOf w Is Form, DirectCast(w, Form), If(w Is Nothing, Nothing, w.FindForm()))
        If panel IsNot Nothing AndAlso Not panel.IsDisposed Then panel.Show()
    End Sub

    Private Sub ToolChanged(ByVal item As ICommandItem)
        Dim ci = TryCast(item, CommandItem)
        Dim tool = If(ci Is Nothing, Nothing, TryCast(ci.Command, BaseTool))
        If m_tool IsNot Nothing AndAlso m_tool IsNot tool Then Guarded(Sub() m_tool.Deactivate())
        m_tool = tool
        m_hostSelect = False
        m_map.Cursor = Cursors.Default
        If tool IsNot Nothing Then Guarded(Sub() m_map.Cursor = If(tool.Cursor, Cursors.Default))
        UpdateStates()
    End Sub

    Private Sub PickHostSelect()
        Session.Application.CurrentTool = Nothing
        m_hostSelect = True
        m_map.Cursor = Cursors.Cross
        UpdateStates()
    End Sub

    ''' <summary>Greys what is disabled and checks the current tool, as ArcMap polls Enabled.</summary>
    Private Sub UpdateStates()
        For Each strip In m_bars.Controls.OfType(Of ToolStrip)()
            UpdateItems(strip.Items)
        Next
        For Each category As TreeNode In m_commands.Nodes
            For Each node As TreeNode In category.Nodes
                Dim t = TryCast(node.Tag, Type)
                Dim c = If(t Is Nothing, Nothing, TryCast(CommandRegistry.Instance(t, Session.Application), BaseCommand))
                Dim color = If(c IsNot Nothing AndAlso IsEnabled(c), SystemColors.WindowText, SystemColors.GrayText)
                If node.ForeColor <> color Then node.ForeColor = color
            Next
        Next
        m_selectTool.Checked = m_hostSelect
    End Sub

    Private Sub UpdateItems(ByVal items As ToolStripItemCollection)
        For Each it As ToolStripItem In items
            Dim c = TryCast(it.Tag, BaseCommand)
            If c IsNot Nothing Then
                it.Enabled = IsEnabled(c)
                Dim checked = c Is m_tool OrElse c.Checked
                If TypeOf it Is ToolStripButton Then DirectCast(it, ToolStripButton).Checked = checked
                If TypeOf it Is ToolStripMenuItem Then DirectCast(it, ToolStripMenuItem).Checked = checked
            End If
            If TypeOf it Is ToolStripMenuItem Then UpdateItems(DirectCast(it, ToolStripMenuItem).DropDownItems)
        Next
    End Sub

    ' ---- Editor menu ----

    Private Sub EditorOpening(ByVal sender As Object, ByVal e As EventArgs)
        Dim editing = Session.Editor.EditState = esriEditState.esriStateEditing
        m_editor.DropDownItems(0).Enabled = Not editing
        For i = 1 To 3
            m_editor.DropDownItems(i).Enabled = editing
        Next
        For Each it In DirectCast(m_editor.DropDownItems(1), ToolStripMenuItem).DropDownItems.OfType(Of ToolStripMenuItem)()
            Dim layer = DirectCast(it.Tag, FeatureLayer)
            it.Enabled = Session.Editor.IsEditable(layer)
            it.Checked = layer Is Session.Editor.CurrentLayer
        Next
    End Sub

    ''' <summary>Writes the edits and goes on editing the same target layer.</summary>
    Private Sub SaveEdits()
        Dim target = DirectCast(Session.Editor.CurrentLayer, FeatureLayer)
        ' In ArcMap, Save Edits writes the edits and keeps the edit session open. This stub
        ' instead ends the session with saving and then starts a new one on the layer that was the
        ' target.
        Session.StopEditing(True)
        Session.StartEditing(target)
    End Sub

    Private Sub StopEditing()
        Select Case MessageBox.Show(Me, "Do you want to save your edits?", Text, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            Case DialogResult.Yes : Session.StopEditing(True)
            Case DialogResult.No : Session.StopEditing(False)
        End Select
    End Sub

    ' ---- The map window ----

    Private Sub MapPaint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Try
            Session.Map.Draw(e.Graphics)
        Catch ex As Exception
            m_status.Text = ex.Message
        End Try
        If m_track IsNot Nothing Then
            Dim a = m_track(0), b = m_track(m_track.Count - 1)
            Using pen As New Pen(Color.Black) With {.DashStyle = Drawing2D.DashStyle.Dash}
                e.Graphics.DrawRectangle(pen, Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Abs(a.X - b.X), Math.Abs(a.Y - b.Y))
            End Using
        End If
    End Sub

    ''' <summary>The current tool gets mouse and keys only while it is enabled.</summary>
    Private Function ToolLive() As Boolean
        Return m_tool IsNot Nothing AndAlso IsEnabled(m_tool)
    End Function

    Private Shared Function ButtonOf(ByVal b As MouseButtons) As Integer
        Return If((b And MouseButtons.Left) <> 0, 1, 0) Or If((b And MouseButtons.Right) <> 0, 2, 0) Or If((b And MouseButtons.Middle) <> 0, 4, 0)
    End Function

    Private Shared Function ShiftOf() As Integer
        Dim k = Control.ModifierKeys
        Return If((k And Keys.Shift) <> 0, 1, 0) Or If((k And Keys.Control) <> 0, 2, 0) Or If((k And Keys.Alt) <> 0, 4, 0)
    End Function

    Private Sub MapMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        m_map.Focus()
        If m_track IsNot Nothing Then Exit Sub
        m_pressed = True
        m_pressAt = e.Location
        If m_hostSelect AndAlso e.Button = MouseButtons.Left Then
            Guarded(AddressOf SelectByRectangle)
        ElseIf ToolLive() Then
            Guarded(Sub() m_tool.OnMouseDown(ButtonOf(e.Button), ShiftOf(), e.X, e.Y))
        End If
    End Sub

    Private Sub MapMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        If m_track IsNot Nothing Then
            m_track.Add(e.Location)
            m_map.Invalidate()
        ElseIf ToolLive() Then
            Guarded(Sub() m_tool.OnMouseMove(ButtonOf(e.Button), ShiftOf(), e.X, e.Y))
        End If
    End Sub

    Private Sub MapMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        m_pressed = False
        If m_track IsNot Nothing Then
            m_track.Add(e.Location)
            m_trackDone = True
        ElseIf ToolLive() Then
            Guarded(Sub() m_tool.OnMouseUp(ButtonOf(e.Button), ShiftOf(), e.X, e.Y))
            ' The Boolean that OnContextMenu returns is dropped, and no host menu follows. In
            ' ArcMap, a False result lets the application show its own context menu.
            If e.Button = MouseButtons.Right Then Guarded(Sub() m_tool.OnContextMenu(e.X, e.Y))
        End If
    End Sub

    ''' <summary>The rubber band (Tracking.Interactive): follows the mouse from the press until the
    ''' release, drawn as a dashed rectangle; the points of the drag in map units.</summary>
    Private Function Track(ByVal display As IScreenDisplay) As List(Of IPoint)
        m_track = New List(Of System.Drawing.Point) From {m_pressAt}
        m_trackDone = Not m_pressed
        Try
            While Not m_trackDone AndAlso Not IsDisposed
                Application.DoEvents()
                Threading.Thread.Sleep(5)
            End While
            Return m_track.Select(Function(p) display.DisplayTransformation.ToMapPoint(p.X, p.Y)).ToList()
        Finally
            m_track = Nothing
            m_map.Invalidate()
        End Try
    End Function

    ''' <summary>The host's select tool: the features the dragged rectangle (or a click, within the
    ''' search tolerance) meets become the selection.</summary>
    Private Sub SelectByRectangle()
        Dim pts = Track(Session.Display)
        Dim a = pts(0), b = pts(pts.Count - 1)
        Dim env As New EnvelopeClass() With {.SpatialReference = Session.Map.SpatialReference}
        env.PutCoords(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Max(a.X, b.X), Math.Max(a.Y, b.Y))
        If env.Width = 0 AndAlso env.Height = 0 Then
            Dim tolerance = Session.Document.SearchTolerance
            env.Expand(tolerance, tolerance, False)
        End If
        Session.SelectByRectangle(env)
    End Sub
End Class
