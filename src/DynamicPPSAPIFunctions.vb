Imports Microsoft.Win32

Public Class DynamicPPSAPIFunctions

    ' Returns the named value of a key under HKEY_LOCAL_MACHINE as a String; a missing key or
    ' value gives "".
    Public Shared Function GetRegValue(inKeyPath As String, inValueName As String) As String
        Using regKey As RegistryKey = Registry.LocalMachine.OpenSubKey(inKeyPath)
            If regKey Is Nothing Then
                Return ""
            End If
            Return regKey.GetValue(inValueName, "").ToString
        End Using
    End Function

End Class
