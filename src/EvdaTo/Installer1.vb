' Registers this assembly's COM-visible types when setup runs the installer, and unregisters them
' on uninstall, each time after the base installer step.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Configuration.Install

Imports Microsoft.Win32

Namespace EvdaTo
<RunInstaller(True)> Public Class Installer1
    Inherits Installer

    ''' <summary>
    ''' Weak references record each constructed installer without keeping it alive, and the lock
    ''' serializes additions to this shared list.
    ''' </summary>
    Shared m_instancelist As New List(Of WeakReference)
    Public Sub New()
        MyBase.New()

        SyncLock m_instancelist
            m_instancelist.Add(New WeakReference(Me))
        End SyncLock

        InitializeComponent()

    End Sub
    Public Overrides Sub Install(ByVal stateSaver As IDictionary)
        MyBase.Install(stateSaver)

        Dim regAsm As New System.Runtime.InteropServices.RegistrationServices
        Dim result As Boolean
        ' SetCodeBase writes the assembly's file location into the registry, and registration also
        ' runs any methods marked ComRegisterFunction, such as generalize.RegisterFunction.
        result = regAsm.RegisterAssembly(Me.GetType().Assembly, System.Runtime.InteropServices.AssemblyRegistrationFlags.SetCodeBase)
    End Sub
    Public Overrides Sub Uninstall(ByVal savedState As IDictionary)
        MyBase.Uninstall(savedState)

        Dim regAsm As New System.Runtime.InteropServices.RegistrationServices
        Dim result As Boolean
        result = regAsm.UnregisterAssembly(Me.GetType().Assembly)
    End Sub

End Class
End Namespace
