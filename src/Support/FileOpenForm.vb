' Lets the user pick a file. The action button opens FileDialog modally, and accepting a file
' there raises FileOk, whose handler closes this form.
Option Strict Off
Option Explicit On 
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Namespace Support
Friend Class FileOpenForm

    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        AddHandler Me.FormClosed, AddressOf Me.FileOpenForm_FormClosed
        AddHandler ActionButton.Click, AddressOf Me.ActionButton_Click
        AddHandler FileDialog.FileOk, AddressOf Me.FileDialog_FileOk
    End Sub

    Private Sub FileOpenForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
    End Sub

    Private Sub ActionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        FileDialog.ShowDialog()
    End Sub

    ''' <summary>
    ''' FileOk is not raised when the file dialog is cancelled, so cancelling leaves this form open.
    ''' e.Cancel stays false, so the file dialog closes too.
    ''' </summary>
    Private Sub FileDialog_FileOk(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Me.Close()
    End Sub
End Class
End Namespace
