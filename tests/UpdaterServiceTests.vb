Imports System.IO
Imports System.Xml.Linq
Imports Xunit

Public Class UpdaterServiceTests

    <Fact>
    Public Sub ServiceStartWritesItsAddressAndAnswers()
        Using folder As New InstallFolder
            folder.StartService()
            ' The service writes its listening address, with a TCP port number, into the shell's
            ' config, where clients read it.
            Assert.Matches("^net\.tcp://localhost:\d+/DocuProUpdaterService$", folder.Setting("ServiceAddress"))
            Assert.True(folder.Client.SayHello)
        End Using

        ' Without the key in the shell's config, the service writes why beside itself and stops.
        Using folder As New InstallFolder
            Dim config = XDocument.Load(folder.Shell & ".config")
            ' Removing ServiceAddress leaves the service nowhere to store its address.
            config.Root.Element("appSettings").Elements("add").First(Function(x) x.@key = "ServiceAddress").Remove()
            config.Save(folder.Shell & ".config")
            ' mono-service writes its lock file into the folder and runs the service with the
            ' folder as working directory.
            folder.Run("mono-service", $"-l:{folder.Path}/service.lock -d:{folder.Path} DocuProUpdater.exe").WaitForExit()
            ' The reason is written to myLog.txt beside the service.
            InstallFolder.WaitFor(Function() File.ReadAllText(Path.Combine(folder.Path, "myLog.txt")) <> "")
            ' No process left running from the folder shows that the service stopped.
            InstallFolder.WaitFor(Function() InstallFolder.CommandLines(folder.Path).Count = 0)
        End Using
    End Sub

    <Fact>
    Public Sub FilesAreWrittenAndFailuresLogged()
        Using folder As New InstallFolder
            folder.StartService()
            Dim client = folder.Client
            Dim logFile = Path.Combine(folder.Path, "LogFile.txt")
            Dim target = Path.Combine(folder.Path, "Large.bin")
            Dim copy = Path.Combine(folder.Path, "Copy.bin")
            Dim unwritable = Path.Combine(folder.Path, "NoSuchFolder", "Large.bin")
            ' Dim data(700000) gives 700001 bytes, more than the default message and array limits,
            ' which Client raises to Int32.MaxValue.
            Dim data(700000) As Byte
            ' A fixed seed makes the same bytes on every run.
            Call New Random(7).NextBytes(data)
            ' An existing target shows that CopyStream replaces the file, not appends to it.
            File.WriteAllText(target, "an older file")

            Assert.True(client.SetLog(logFile))
            Assert.True(File.Exists(logFile))
            Assert.True(client.CopyStream(data, target, logFile))
            Assert.Equal(data, File.ReadAllBytes(target))
            Assert.True(client.CopyFile(target, copy, logFile))
            Assert.Equal(data, File.ReadAllBytes(copy))
            Assert.True(client.WriteLog(logFile, "first entry"))
            ' Each failure appends its exception message to the log, after "first entry".
            Assert.False(client.CopyStream(data, unwritable, logFile))
            Assert.False(client.CopyFile(target, unwritable, logFile))

            Dim logLines = File.ReadAllLines(logFile)
            ' Three lines: "first entry" and the two failure messages; SetLog and the successful
            ' copies add none.
            Assert.Equal(3, logLines.Length)
            Assert.Equal("first entry", logLines(0))
            Assert.False(File.Exists(unwritable))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreStoredInTheProgramsConfig()
        Using folder As New InstallFolder
            folder.StartService()
            Dim client = folder.Client
            Assert.True(client.WriteUpdatePath("/srv/Document Pro", folder.Shell))
            Assert.True(client.WriteLastUpdate(folder.Shell, "12/15/2026 9:30 AM"))
            Assert.Equal("/srv/Document Pro", client.GetUpdatePath(folder.Shell))
            Assert.Equal("12/15/2026 9:30 AM", folder.Setting("LastUpdate"))
            ' The updater's own .config has no such key.
            Assert.False(client.WriteUpdatePath("/srv/Document Pro", Path.Combine(folder.Path, "DocuProUpdater.exe")))
        End Using
    End Sub

    <Fact>
    Public Sub LaunchApplicationStartsTheProgram()
        Using folder As New InstallFolder
            folder.StartService()
            Dim docuPro = Path.Combine(folder.Path, "DocuPro.exe")
            File.Copy(Path.Combine(InstallFolder.Example, "Install Files", "DocuPro.exe"), docuPro)
            Assert.True(folder.Client.LaunchApplication(docuPro))
            InstallFolder.WaitFor(Function() File.Exists(Path.Combine(folder.Path, "DocuPro.started.txt")))
            ' A missing program makes Process.Start throw, which LaunchApplication turns into
            ' False.
            Assert.False(folder.Client.LaunchApplication(Path.Combine(folder.Path, "NoSuchProgram.exe")))
        End Using
    End Sub

End Class
