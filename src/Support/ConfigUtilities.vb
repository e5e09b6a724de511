Imports Microsoft.Win32

Namespace Support
    ''' <summary>
    ''' Registry reads and the one-time copy of the attribute-factor weightings (transfer95to100).
    ''' </summary>
    Friend Module ConfigUtilities

        ''' <summary>
        ''' Reads value sName under key sKey of the hive lHive; sDefault when the key or the value is
        ''' missing.
        ''' </summary>
        Public Function ReadRegistryString(ByVal lHive As RegistryHive, ByVal sKey As String, ByVal sName As String, ByVal sDefault As String) As String
            Try
                Using pRoot As RegistryKey = RegistryKey.OpenBaseKey(lHive, RegistryView.Default)
                    Using pKey As RegistryKey = pRoot.OpenSubKey(sKey)
                        If pKey Is Nothing Then Return sDefault
                        Dim o As Object = pKey.GetValue(sName)
                        If o Is Nothing Then Return sDefault
                        Return CStr(o)
                    End Using
                End Using
            Catch
                Return sDefault
            End Try
        End Function

        ''' <summary>
        ''' Copies the weighting databases sSource1 and sSource2 for the order sJob into the folder
        ''' under CommonApplicationData that transfer95to100 checks; a source that is not an
        ''' existing file is skipped and an existing copy is kept.
        ''' </summary>
        Public Sub CopyWeightings(ByVal sJob As String, ByVal sSource1 As String, ByVal sSource2 As String)
            Dim sTarget As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & MapHelpers.gsAttributeFactorsOnServerFolder
            For Each sSource As String In New String() {sSource1, sSource2}
                If System.IO.File.Exists(sSource) Then
                    System.IO.Directory.CreateDirectory(sTarget)
                    Dim sCopy As String = System.IO.Path.Combine(sTarget, System.IO.Path.GetFileName(sSource))
                    If Not System.IO.File.Exists(sCopy) Then System.IO.File.Copy(sSource, sCopy)
                End If
            Next
        End Sub

    End Module
End Namespace
