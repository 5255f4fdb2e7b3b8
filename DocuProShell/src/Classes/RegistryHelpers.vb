' Opens read-only keys under HKEY_LOCAL_MACHINE and reads single values from them. It tries the
' native SOFTWARE path first and falls back to the WOW6432Node path. GetRegistryValue closes the
' key it opened.
Namespace Classes
Public Class RegistryHelpers

    Public Shared Function GetRegistryKey() As Microsoft.Win32.RegistryKey
        Return GetRegistryKey(String.Empty)
    End Function

    Public Shared Function GetRegistryKey(keyPath As String) As Microsoft.Win32.RegistryKey
        'A hack for Windows 64-bit that keeps the same reg strings for different architecture
        keyPath = keyPath.Replace("HKEY_LOCAL_MACHINE\SOFTWARE\", String.Empty)
        ' Example: "HKEY_LOCAL_MACHINE\SOFTWARE\Foo\Bar" becomes "Foo\Bar", giving
        ' "software\Foo\Bar" and then "software\WOW6432Node\Foo\Bar"; the case-sensitive Replace
        ' strips only that exact prefix.
        Dim _64bitKeyPath As String = String.Format("software\{0}", keyPath)
        Dim _32bitKeyPath As String = String.Format("software\WOW6432Node\{0}", keyPath)

        Dim _rootKey = My.Computer.Registry.LocalMachine.OpenSubKey(_64bitKeyPath, False)
        If _rootKey Is Nothing Then
            _rootKey = My.Computer.Registry.LocalMachine.OpenSubKey(_32bitKeyPath, False)
        End If

        Return _rootKey
    End Function

    Public Shared Function GetRegistryValue(keyPath As String, keyName As String) As Object
        Dim _rootKey = GetRegistryKey(keyPath)

        If _rootKey IsNot Nothing Then
            ' Nothing comes back when neither key exists or the value is absent.
            Dim keyValue = _rootKey.GetValue(keyName)
            _rootKey.Close()
            Return keyValue
        End If

        Return Nothing
    End Function
End Class
End Namespace
