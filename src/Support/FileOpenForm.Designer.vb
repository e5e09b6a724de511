Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class FileOpenForm
	Inherits System.Windows.Forms.Form
#Region "Windows-Form-Designer Generated Code "
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public _infoToolTip As System.Windows.Forms.ToolTip
    Public WithEvents LogoPicture As System.Windows.Forms.PictureBox
    Public WithEvents ActionButton As System.Windows.Forms.Button
    Public WithEvents OptionsGroup As System.Windows.Forms.GroupBox
    Friend WithEvents FileDialog As System.Windows.Forms.OpenFileDialog
#End Region
End Class
End Namespace
