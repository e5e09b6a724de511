Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class SaveMailForm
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
    Public WithEvents LogoPicture As System.Windows.Forms.PictureBox
    Public WithEvents SaveButton As System.Windows.Forms.Button
    Public WithEvents OptionsGroup As System.Windows.Forms.GroupBox
    Public WithEvents MailButton As System.Windows.Forms.Button
    Friend WithEvents ThirdLabel As System.Windows.Forms.Label
    Friend WithEvents SecondLabel As System.Windows.Forms.Label
    Friend WithEvents FirstLabel As System.Windows.Forms.Label
    Friend WithEvents Parameter1Box As System.Windows.Forms.TextBox
    Friend WithEvents Parameter2Box As System.Windows.Forms.TextBox
    Friend WithEvents Parameter0Box As System.Windows.Forms.TextBox
    Friend WithEvents SaveDialog As System.Windows.Forms.SaveFileDialog
#End Region
End Class
End Namespace
