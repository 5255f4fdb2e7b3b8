Imports System.Configuration.Install
Imports System.IO
Imports DocuProShell
Imports Microsoft.Win32
Imports Xunit

Public Class InstallerTests

    Private Const installUtil As String = "/usr/lib/mono/4.5/installutil.exe"

    ''' <summary>
    ''' Mono's installutil hands the installer no Context, so nothing is saved, and Committed starts
    ''' the shell with the defaults that CustomParameters reads for an empty saved state. Mono runs
    ''' "folder\DocuProShell.exe" from the folder above, where the shell's dependencies are missing,
    ''' so it stops again within a fraction of a second: its start is watched for closely.
    ''' </summary>
    <Fact>
    Public Sub InstallStartsTheShellWithTheSavedArguments()
        Using folder As New InstallFolder
            folder.Run("mono", installUtil & " DocuProShell.exe")
            InstallFolder.WaitFor(Function() folder.CommandLines.Values.Any(Function(x) x.EndsWith(folder.Path & "\DocuProShell.exe empty true false")), pollMilliseconds:=2)
        End Using
    End Sub

    ''' <summary>
    ''' Driven as Windows' installutil drives it: a Context that names the assembly, then BeforeInstall.
    ''' </summary>
    <Fact>
    Public Sub BeforeInstallDropsPendingRenamesOfTheInstallFolder()
        Const sessionManager = "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Control\Session Manager"
        Using folder As New InstallFolder
            Registry.SetValue(sessionManager, "PendingFileRenameOperations", {"/other/Keep.dll", Path.Combine(folder.Path, "Old.dll")})
            Using installer As New InstallerClass
                installer.Context = New InstallContext
                installer.Context.Parameters("AssemblyPath") = folder.Shell
                GetType(Installer).GetMethod("OnBeforeInstall", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(installer, {New Hashtable})
            End Using
            Assert.Equal({"/other/Keep.dll"}, Registry.GetValue(sessionManager, "PendingFileRenameOperations", Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub UninstallDeletesAllButTheProgramsOwnFiles()
        Using folder As New InstallFolder
            For Each name In {"DocuPro.exe", "WcfDocuProUpdater.dll", "ShellIntegration.dll"}
                File.WriteAllText(Path.Combine(folder.Path, name), name)
            Next
            Directory.CreateDirectory(Path.Combine(folder.Path, "Templates"))
            File.WriteAllText(Path.Combine(folder.Path, "Templates", "Letter.dpt"), "letter")

            folder.Run("mono", installUtil & " /uninstall DocuProShell.exe").WaitForExit()

            Dim remaining = Directory.GetFileSystemEntries(folder.Path).Select(Function(x) Path.GetFileName(x))
            Assert.Subset(remaining.ToHashSet, New HashSet(Of String) From {"DocuProShell.exe", "DocuProShell.exe.config", "DocuProUpdater.exe", "WcfDocuProUpdater.dll", "ShellIntegration.dll"})
            Assert.All(remaining, Sub(x) Assert.Matches("^(DocuProUpdater|DocuProShell|WcfDocuProUpdater|Shell)", x))
        End Using
    End Sub

End Class
