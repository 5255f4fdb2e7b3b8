Imports System.IO
Imports System.Reflection
Imports System.ServiceModel
Imports System.Xml.Linq
Imports DocuProShell.UpdaterService

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A copy of the built programs in a folder of its own, as setup lays them down; the update service
''' started there by mono-service, and the shell started as a user starts it, with its own HOME.
''' </summary>
Public Class InstallFolder
    Implements IDisposable

    Public Shared ReadOnly Example As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "example"))
    Public ReadOnly Path As String = IO.Path.Combine(IO.Path.GetTempPath, "DocuProTests", Guid.NewGuid.ToString("N"))
    Public ReadOnly Home As String = Path & "-home"
    Public ReadOnly Shell As String = IO.Path.Combine(Path, "DocuProShell.exe")

    Public Sub New()
        Directory.CreateDirectory(Path)
        Directory.CreateDirectory(Home)
        For Each builtFile In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(builtFile, IO.Path.Combine(Path, IO.Path.GetFileName(builtFile)))
        Next
    End Sub

    Public Function Setting(key As String) As String
        Return XDocument.Load(Shell & ".config").Root.Element("appSettings").Elements("add").First(Function(x) x.@key = key).@value
    End Function

    Public Sub StartService()
        Run("mono-service", $"-l:{Path}/service.lock -d:{Path} DocuProUpdater.exe").WaitForExit()
        WaitFor(Function() Setting("ServiceAddress") <> "")
        WaitFor(Function() Client().SayHello)
    End Sub

    Public Sub StopService()
        Run("kill", File.ReadAllText(Path & "/service.lock")).WaitForExit()
        WaitFor(Function() Not File.Exists(Path & "/service.lock"))
    End Sub

    Public Function Client() As DocuProUpdaterServiceClient
        Dim binding As New NetTcpBinding With {.MaxReceivedMessageSize = Int32.MaxValue}
        binding.ReaderQuotas.MaxArrayLength = Int32.MaxValue
        Return New DocuProUpdaterServiceClient(binding, New EndpointAddress(Setting("ServiceAddress")))
    End Function

    Public Function StartShell(ParamArray args() As String) As Process
        Return Run("mono", Shell & " " & String.Join(" ", args))
    End Function

    Public Function Run(fileName As String, arguments As String) As Process
        Dim info As New ProcessStartInfo(fileName, arguments) With {.WorkingDirectory = Path, .UseShellExecute = False}
        info.EnvironmentVariables("HOME") = Home
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    ''' <summary>
    ''' The command lines of the processes that run from the given path, their arguments separated by
    ''' NUL characters as /proc holds them.
    ''' </summary>
    Public Shared Function CommandLines(path As String) As Dictionary(Of Integer, String)
        Dim result As New Dictionary(Of Integer, String)
        For Each procFolder In Directory.GetDirectories("/proc").Where(Function(x) IsNumeric(IO.Path.GetFileName(x)))
            Try
                Dim commandLine = File.ReadAllText(procFolder & "/cmdline").TrimEnd(vbNullChar)
                If commandLine.Contains(path) Then result.Add(CInt(IO.Path.GetFileName(procFolder)), commandLine)
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
        Next
        Return result
    End Function

    Public Shared Function WindowShown(title As String) As Boolean
        Using lister = Process.Start(New ProcessStartInfo("xwininfo", "-root -tree") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return lister.StandardOutput.ReadToEnd.Contains("""" & title & """")
        End Using
    End Function

    Public Shared Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 60, Optional pollMilliseconds As Integer = 250)
        Dim deadline = Now.AddSeconds(seconds)
        Do
            Try
                If condition() Then Return
            Catch ex As Exception When Now < deadline
            End Try
            If Now > deadline Then Throw New TimeoutException("The condition did not come true in time.")
            Threading.Thread.Sleep(pollMilliseconds)
        Loop
    End Sub

    ''' <summary>
    ''' Ends what the test started here, then waits until no System.Threading.Timer is pending in the test
    ''' domain. Mono's registry saves a changed key from a timer three seconds after the change; when the
    ''' runner unloads the domain while Mono's timer thread is sorting two or more timers, the runner never
    ''' ends.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Kill(Path)
        Dim scheduler = GetType(Threading.Timer).GetNestedType("Scheduler", BindingFlags.NonPublic)
        Dim pending = CType(scheduler.GetField("list", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(scheduler.GetField("instance", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)), ICollection)
        WaitFor(Function() pending.Count = 0)
    End Sub

    Public Sub Kill(path As String)
        For Each pid In CommandLines(path).Keys
            Run("kill", "-9 " & pid).WaitForExit()
        Next
    End Sub
End Class
