Imports System.Configuration.Install
Imports System.IO
Imports DocuProShell
Imports Microsoft.Win32
Imports Xunit

Public Class InstallerTests

    Private Const installUtil As String = "/usr/lib/mono/4.5/installutil.exe"

    ''' <summary>
    ''' Driven in-process as Windows Installer drives it: a Context that names the assembly and holds the
    ''' setup's values, then BeforeInstall, Install and Committed on one saved state. Committed starts the
    ''' shell beside the DocuProShell assembly loaded here, by a "folder\DocuProShell.exe" path that Mono
    ''' runs from the folder above, where the shell's dependencies are missing; so it stops again within a
    ''' fraction of a second, and its start is watched for closely.
    ''' </summary>
    <Fact>
    Public Sub InstallDropsPendingRenamesAndStartsTheShellWithTheSetupsValues()
        Const sessionManager = "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Control\Session Manager"
        Dim startedShell = Path.GetDirectoryName(GetType(InstallerClass).Assembly.Location) & "\DocuProShell.exe"
        Dim currentDirectory = Environment.CurrentDirectory
        Using folder As New InstallFolder
            Try
                Registry.SetValue(sessionManager, "PendingFileRenameOperations", {"/other/Keep.dll", "", Path.Combine(folder.Path, "Old.dll"), ""})
                Dim savedState As New Hashtable
                Using installer As New InstallerClass
                    installer.Context = New InstallContext
                    installer.Context.Parameters("AssemblyPath") = folder.Shell
                    installer.Context.Parameters("DatabaseInstallPath") = "/srv/Docu Pro Data"
                    installer.Context.Parameters("RequestFromSpoof") = "true"
                    _Raise(installer, "OnBeforeInstall", savedState)
                    installer.Install(savedState)
                    _Raise(installer, "OnCommitted", savedState)
                End Using

                Assert.Equal({"/other/Keep.dll", ""}, Registry.GetValue(sessionManager, "PendingFileRenameOperations", Nothing))
                InstallFolder.WaitFor(Function() InstallFolder.CommandLines(startedShell).Values.Any(Function(x) x.EndsWith(String.Join(vbNullChar, startedShell, "/srv/Docu Pro Data", "true", "true"))), pollMilliseconds:=2)
            Finally
                folder.Kill(startedShell)
                Environment.CurrentDirectory = currentDirectory
            End Try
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

    Private Shared Sub _Raise(installer As InstallerClass, eventMethod As String, savedState As IDictionary)
        GetType(Installer).GetMethod(eventMethod, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(installer, {savedState})
    End Sub

End Class
