' Plain data record for one installer file: its location, service flag and name, and its install
' and uninstall command lines.
Namespace Classes
Public Class InstallerFile
    Public Property FileName As String
    Public Property Location As String
    Public Property Description As String
    Public Property IsInstallerFile As Boolean
    Public Property IsService As Boolean
    Public Property ServiceName As String
    Public Property InstallCommandLine As String
    Public Property UninstallCommandLine As String
End Class
End Namespace
