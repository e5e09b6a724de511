Imports Support

Namespace EvdaTo
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNORTENIXCommand
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents RunButton As System.Windows.Forms.Button
    Friend WithEvents RunPanel As System.Windows.Forms.Panel

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.RunButton = New System.Windows.Forms.Button
        Me.RunPanel = New System.Windows.Forms.Panel
        Me.SuspendLayout()
        '
        'RunButton
        '
        Me.RunButton.AutoSize = True
        Me.RunButton.BackgroundImage = CType(ImageResources.nortenix_cp1, System.Drawing.Image)
        Me.RunButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.RunButton.Cursor = System.Windows.Forms.Cursors.Hand
        Me.RunButton.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.RunButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.RunButton.Font = New System.Drawing.Font(ResourceStrings.GetString(61626), 6.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RunButton.ForeColor = System.Drawing.SystemColors.Control
        Me.RunButton.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.RunButton.Location = New System.Drawing.Point(23, 25)
        Me.RunButton.Margin = New System.Windows.Forms.Padding(0)
        Me.RunButton.Name = ResourceStrings.GetString(82289)
        Me.RunButton.Size = New System.Drawing.Size(43, 23)
        Me.RunButton.TabIndex = 0
        Me.RunButton.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.RunButton.UseVisualStyleBackColor = True
        '
        'RunPanel
        '
        Me.RunPanel.BackgroundImage = CType(ImageResources.nortenix_cp1, System.Drawing.Image)
        Me.RunPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.RunPanel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.RunPanel.Location = New System.Drawing.Point(219, 21)
        Me.RunPanel.Name = ResourceStrings.GetString(82310)
        Me.RunPanel.Size = New System.Drawing.Size(42, 21)
        Me.RunPanel.TabIndex = 3
        '
        'frmNORTENIXCommand
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(320, 92)
        Me.Controls.Add(Me.RunPanel)
        Me.Controls.Add(Me.RunButton)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font(ResourceStrings.GetString(61626), 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Location = New System.Drawing.Point(3, 24)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = ResourceStrings.GetString(82323)
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = ResourceStrings.GetString(82352)
        Me.ToolTip1.SetToolTip(Me, ResourceStrings.GetString(82369))
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
End Namespace
