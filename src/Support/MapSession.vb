' Holds state shared across the session and the Win32 and HTML Help declarations that the add-in's
' forms use. MxApplication is the ArcMap application that the map helpers and the prompt dialog
' cast to IApplication to reach the focus map. ET_ShowHelp opens a topic from the file at
' HelpFilePath through HtmlHelp.
Imports ESRI.ArcGIS.ArcMapUI

Namespace Support
Friend Module MapSession

    Public GenFunRunner As GenFunRuntime.TGTEGenFunRun
    ''' <summary>
    ''' This must be assigned before any helper that reaches the document through it is called.
    ''' </summary>
    Public MxApplication As IMxApplication
    Public Const GwlHwndParent As Integer = -8
    Public CommandHandler As AreaCalcForm
    Public MapHandler As TraverseForm
    Public LayerHandler As DomainAttributeForm
    Public ExtentHandler As AdminForm
    ''' <summary>
    ''' Holds the HtmlHelp return value from the latest ET_ShowHelp call.
    ''' </summary>
    Private helpResult As Integer
    Private Const HH_DISPLAY_TOPIC As Integer = 0
    Private Const HH_SET_WIN_TYPE As Integer = 4
    Private Const HH_GET_WIN_TYPE As Integer = 5
    Private Const HH_GET_WIN_HANDLE As Integer = 6
    Private Const HH_DISPLAY_TEXT_POPUP As Integer = 14
    Private Const HH_HELP_CONTEXT As Integer = 15
    Private Const HH_TP_HELP_CONTEXTMENU As Integer = 16
    Private Const HH_TP_HELP_WM_HELP As Integer = 17

    Public Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal wNewLong As Integer) As Long
    Public Declare Function SetForegroundWindow Lib "user32" Alias "SetForegroundWindow" (ByVal hwnd As Long) As Long
    ''' <summary>
    ''' The caller's RECT is filled in place through ByRef.
    ''' </summary>
    Public Declare Function GetWindowRect Lib "user32.dll" Alias "GetWindowRect" (ByVal hwnd As Integer, ByRef lpRect As RECT) As Integer
    Private Declare Function HtmlHelp Lib "hhctrl.ocx" Alias "HtmlHelpA" (ByVal hwndCaller As Integer, ByVal pszFile As String, ByVal uCommand As Integer, ByVal dwData As String) As Integer

    Public CommandForm As New EvdaTo.frmNORTENIXCommand()
    Public Session As New LayerSelectionForm2()
    Public HelpFilePath As String = My.Application.Info.DirectoryPath & ""

    ''' <summary>
    ''' The topic is passed as dwData together with HH_DISPLAY_TOPIC.
    ''' </summary>
    Public Sub ET_ShowHelp(ByVal hwndCaller As Integer, ByRef sTopic As String)
        helpResult = HtmlHelp(hwndCaller, HelpFilePath, HH_DISPLAY_TOPIC, sTopic)
    End Sub

    ''' <summary>
    ''' The field order matches the Win32 RECT layout, which lets GetWindowRect fill it directly.
    ''' </summary>
    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    Public Structure attRulesX
        Dim split As String
        Dim pair As String
        Dim union As String
    End Structure

End Module
End Namespace
