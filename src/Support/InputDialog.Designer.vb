Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class InputDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
    Public ToolTips As System.Windows.Forms.ToolTip
    Friend WithEvents FileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents MethodList As System.Windows.Forms.ComboBox
    Friend WithEvents FirstInput As System.Windows.Forms.TextBox
    Friend WithEvents SecondInput As System.Windows.Forms.TextBox
    Friend WithEvents ThirdInput As System.Windows.Forms.TextBox
    Friend WithEvents FirstLabelText As System.Windows.Forms.Label
    Friend WithEvents SecondLabelText As System.Windows.Forms.Label
    Friend WithEvents ThirdLabelText As System.Windows.Forms.Label
    Friend WithEvents SingleLabel As System.Windows.Forms.Label
    Friend WithEvents CaptionLabel As System.Windows.Forms.Label
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents RightOption As System.Windows.Forms.RadioButton
    Friend WithEvents LeftOption As System.Windows.Forms.RadioButton
End Class
End Namespace
