Namespace Support
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class ChoiceDialog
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
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents PromptLabel As System.Windows.Forms.Label
    Public WithEvents ChoiceBox As System.Windows.Forms.ComboBox
#End Region
End Class
End Namespace
