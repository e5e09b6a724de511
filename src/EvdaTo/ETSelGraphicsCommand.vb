' ArcMap command that, once registered in the ArcMap commands component category, passes its click
' to MapGraphics.ET_PopulateGraphicsDialog. The COM register and unregister hooks build the class
' key from the type's GUID and pass it to MxCommands. OnCreate must run before OnClick so that the
' shared MapSession.MxApplication holds the ArcMap application, which other commands and the
' graphics code read. Errors in either entry point are shown in a message box and are not
' rethrown.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports Support

Namespace EvdaTo
<ComClass(ETSelGraphicsCommand.ClassId, ETSelGraphicsCommand.InterfaceId, ETSelGraphicsCommand.EventsId), ProgId("RenveTia10.ETSelGraphicsCommand")> _
Public NotInheritable Class ETSelGraphicsCommand
    Inherits BaseCommand


    Public Const ClassId As String = "aea133d1-a579-40fd-ba92-7abb370c87e2"
    Public Const InterfaceId As String = "bb9b9229-5c65-4a21-a3a0-89d316f376da"
    Public Const EventsId As String = "613502d9-3574-4c51-8c88-e8dfbd53a052"
    Private m_enabledE As Boolean

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM; ComVisible(False) keeps the hook itself off
    ''' the COM interface.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> Public Shared Sub RegisterFunction(ByVal registerType As Type)

        ArcGISCategoryRegistration(registerType)

    End Sub
    <ComUnregisterFunction(), ComVisible(False)> Public Shared Sub UnregisterFunction(ByVal registerType As Type)

        ArcGISCategoryUnregistration(registerType)

    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)

        ' Doubled braces are literal braces in String.Format, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{aea133d1-a579-40fd-ba92-7abb370c87e2} for this class.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)

        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region

    Public Sub New()
        MyBase.New()

        ''''''''''''''''''''''''''''''''''
        'Base class properties
        ''''''''''''''''''''''''''''''''''
        'Localizable text information
        m_category = ResRenveTiaTitle 'localizable text
        m_caption = ResMenuSetSelectGraphicsLayerCommand 'localizable text

        m_message = ResMenuSetSelectGraphicsLayerCommand 'localizable text
        m_toolTip = ResMenuSetSelectGraphicsLayerCommand 'localizable text
        m_name = ResNameSetSelectGraphicsLayerCommand  'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")

        'Workflow information
        m_helpID = 1055
        m_helpFile = MapSession.HelpFilePath

    End Sub


    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If Not hook Is Nothing Then
                ' Only an ArcMap application hook enables the command and is stored in the shared
                ' session; any other hook type leaves MapSession untouched.
                If TypeOf hook Is IMxApplication Then
                    MapSession.MxApplication = hook

                    ''''''''''''''''''''''''''''''''''
                    'Enable/Disable control
                    ''''''''''''''''''''''''''''''''''
                    m_enabled = True
                Else


                    m_enabled = False

                End If
            End If

        Catch ex As Exception
            Dim iret As MsgBoxResult
            iret = MsgBox(Err.Description, , ResRenveTiaTitle)

        End Try
    End Sub

    ''' <summary>
    ''' Always reports True, so the m_enabled value chosen in OnCreate does not decide whether
    ''' ArcMap enables the command.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ''''''''''''''''''''''''''''''''''
            'Enable/Disable control
            ''''''''''''''''''''''''''''''''''
            Enabled = True

        End Get
    End Property

    Public Overrides Sub OnClick()
        Try

            MapGraphics.ET_PopulateGraphicsDialog()

        Catch ex As Exception
            Dim iret As MsgBoxResult
            ' The message joins the error number, description and source between resource strings
            ' and ends with the graphics tag.
            iret = MsgBox(ResRenveTiaTitle & ResErrorNumberIs & Err.Number & ResError & Err.Description & ResErrorSourceIS & Err.Source & ResTagGraphics)

        End Try

    End Sub
End Class
End Namespace
