' A form that receives the application and document through write-only properties and, when the
' run control is clicked, opens a modal settings dialog. The dialog's table selection starts at
' the saved current tab, and tab 4 gets its own pair of button captions.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports Support

Namespace EvdaTo
''' <summary>
''' Summary description for frmNORTENIXCommand.
''' </summary>
Public Class frmNORTENIXCommand
    Inherits System.Windows.Forms.Form

    Private pApplication As IApplication
    Private pMxDocument As IMxDocument

    ''' <summary>
    ''' These setters only store references into fields.
    ''' </summary>
    Public WriteOnly Property Doc() As IMxDocument
        Set(ByVal Value As IMxDocument)
            pMxDocument = Value
        End Set
    End Property
    Public WriteOnly Property Application() As IApplication
        Set(ByVal Value As IApplication)
            pApplication = Value
        End Set
    End Property

    Private Sub RunPanel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RunPanel.Click
        Try
            ' Using disposes the dialog once ShowDialog returns or an error is thrown.
            Using dlgShowTG As New SettingsForm
            dlgShowTG.cmbNORTENIXTable.SelectedIndex = SettingsAccessor.Settings.CurTab

            ' Tab index 4 uses alternate captions for both buttons. Every other tab uses the
            ' default pair.
            If SettingsAccessor.Settings.CurTab = 4 Then
                dlgShowTG.cmdNORTENIXCancel.Text = ResourceStrings.GetString(79385)
                dlgShowTG.Button1.Text = ResourceStrings.GetString(79424)
            Else
                dlgShowTG.cmdNORTENIXCancel.Text = ResourceStrings.GetString(78936)
                dlgShowTG.Button1.Text = ResourceStrings.GetString(78902)
            End If

            dlgShowTG.ShowDialog()
            End Using
        Catch ex As Exception
            Dim tempmsg As MsgBoxResult = MsgBox(Err.Description)
        End Try
    End Sub

End Class
End Namespace
