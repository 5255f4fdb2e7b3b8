Imports System.Configuration.Install.Installer
Imports System.Collections
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.IO
Imports System.Linq

''' <summary>
''' RunInstaller(True) lets the install tooling find and run this installer.
''' </summary>
<RunInstaller(True)> Public Class InstallerClass
    Inherits System.Configuration.Install.Installer

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' Committed starts the application, BeforeUninstall removes files and BeforeInstall clears
    ''' stale pending renames.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        AddHandler Committed, AddressOf MyInstaller_Committed
        AddHandler BeforeUninstall, AddressOf MyInstaller_BeforeUninstalling
        AddHandler BeforeInstall, AddressOf MyInstaller_BeforeInstalling
    End Sub

    ''' <summary>
    ''' Runs only after a successful install. It reads the values that Install stored in SavedState.
    ''' Every failure is swallowed, so a failed launch never fails the setup.
    ''' </summary>
    Private Sub MyInstaller_Committed(sender As Object, e As System.Configuration.Install.InstallEventArgs)
        Try
            Dim _params As New Classes.CustomParameters(e.SavedState)
            ' Quoted, so that a path with spaces stays one argument; trailing backslashes are doubled,
            ' so that they do not escape the closing quote.
            Dim installPathArgument As String = """" & Text.RegularExpressions.Regex.Replace(_params.DatabaseInstallPath, "(\\+)$", "$1$1") & """"

            Try
                ' Arguments are the install path, a literal "true" and RequestFromSpoof. Main
                ' reads the third argument as the spoofed-user flag. A False return or an
                ' exception falls through to the plain start below.
                If Not Classes.ProcessAsUser.Launch(System.IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location) & "\DocuProShell.exe " & installPathArgument & " true " & _params.RequestFromSpoof) Then Throw New Exception("Failed to emulate user.")
            Catch ex As Exception

                ' Fallback start in the installer's own account.
                Dim startInfo As New ProcessStartInfo(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location) & "\DocuProShell.exe")

                'Basic Properties needed for a process
                'Use ProcessWindowStyle.Hidden for no window
                'Use ProcessWindowStyle.Normal for a window visible
                startInfo.WindowStyle = ProcessWindowStyle.Normal
                'Pass arguments to your process like a standard console program
                startInfo.Arguments = installPathArgument & " true " & _params.RequestFromSpoof
                'Set WorkingDirectory for your process
                System.IO.Directory.SetCurrentDirectory(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location))
                'Start your process with this call
                Process.Start(startInfo)
            End Try
        Catch
        End Try
    End Sub

    Public Overrides Sub Install(savedState As IDictionary)
        'This custom install action code will be the code that executes when the user runs the 
        'setup.exe for the application.  

        'The code below gets the values of the custom parameters that the user 
        'entered (or provided via command line or Setup.ini values) and saves those values in the 
        'saved state information for use later during the commit or rollback of the setup.

        'Before we move on make sure to call the base class' Install.  This will enable the 
        'Installers found in the Installers collection in the Designer as well as this one to be
        'called.
        Dim _params As New Classes.CustomParameters(Me.Context)

        ' Parameters are stored before the base Install runs, so Commit and Uninstall can read
        ' them from savedState.
        SaveCustomParametersInStateSaverDictionary(savedState, _params)
        MyBase.Install(savedState)
    End Sub


    ''' <summary>
    ''' Add throws when the key already exists, so existing entries are overwritten instead.
    ''' </summary>
    Private Sub SaveCustomParametersInStateSaverDictionary(stateSaver As IDictionary, customParameters As Classes.CustomParameters)
        'Adding CommandLine values to StateSaver for use in Uninstall
        If stateSaver.Contains("DatabaseInstallPath") Then
            stateSaver("DatabaseInstallPath") = customParameters.DatabaseInstallPath
        Else
            stateSaver.Add("DatabaseInstallPath", customParameters.DatabaseInstallPath)
        End If
        If stateSaver.Contains("RequestFromSpoof") Then
            stateSaver("RequestFromSpoof") = customParameters.RequestFromSpoof
        Else
            stateSaver.Add("RequestFromSpoof", customParameters.RequestFromSpoof)
        End If
    End Sub

    Public Overrides Sub Uninstall(savedState As System.Collections.IDictionary)
        MyBase.Uninstall(savedState)
    End Sub

    Public Overrides Sub Commit(savedState As IDictionary)
        ' When you override this method, your code should save the settings of any changes made 
        ' in the event of successful installation. 

        MyBase.Commit(savedState)
    End Sub

    Public Overrides Sub Rollback(savedState As IDictionary)
        ' If Rollback is overridden in your derived class, your code should undo the changes made by 
        ' the installation. When you override this method, your code should restore the computer 
        ' to its previous state

        MyBase.Rollback(savedState)
    End Sub

    ''' <summary>
    ''' With a Nothing target and DELAY_UNTIL_REBOOT, Windows deletes the file at the next reboot.
    ''' It records this under PendingFileRenameOperations.
    ''' </summary>
    <DllImport("kernel32.dll")> _
    Friend Shared Function MoveFileEx(lpExistingFileName As String, lpNewFileName As String, dwFlags As MoveFileFlags) As Boolean
    End Function

    ''' <summary>
    ''' Values match the Win32 MOVEFILE_ flags; only DELAY_UNTIL_REBOOT is used here.
    ''' </summary>
    Friend Enum MoveFileFlags
        MOVEFILE_REPLACE_EXISTING = &H1
        MOVEFILE_COPY_ALLOWED = &H2
        MOVEFILE_DELAY_UNTIL_REBOOT = &H4
        MOVEFILE_WRITE_THROUGH = &H8
    End Enum

    ''' <summary>
    ''' Deletions scheduled by an earlier uninstall would otherwise remove freshly installed files
    ''' at the next reboot. So the source/target pairs naming the install folder are dropped before
    ''' installing.
    ''' </summary>
    Private Sub MyInstaller_BeforeInstalling(sender As Object, e As System.Configuration.Install.InstallEventArgs)
        Dim location As String = System.IO.Path.GetDirectoryName(Context.Parameters("AssemblyPath"))
        Dim logText As String = location & System.Environment.NewLine

        Dim pendingReboots() As String
        Dim pendingRenames As List(Of String)
        Dim newPendingRenames As List(Of String)

        Try
            ' The value is a multi-string. When it is missing, the method returns without writing.
            ' A missing key throws and lands in the outer Catch.
            pendingReboots = CType(Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Session Manager").GetValue("PendingFileRenameOperations"), String())
            If pendingReboots Is Nothing Then Return

            pendingRenames = pendingReboots.ToList
            newPendingRenames = New List(Of String)

            For i As Integer = 0 To pendingRenames.Count - 1 Step 2
                ' Entries come in source/target pairs (an empty target deletes the source), and a pair
                ' is kept or dropped whole.
                Dim pair As List(Of String) = pendingRenames.Skip(i).Take(2).ToList
                Try
                    logText &= String.Join(System.Environment.NewLine, pair) & System.Environment.NewLine
                    ' Plain case-sensitive substring match against the install folder.
                    If Not pair.Any(Function(x) x.Contains(location)) Then
                        'No need to delete entries in the pendingRenames List because it isn't saved
                        'Saves all except those that contain our install path
                        newPendingRenames.AddRange(pair)
                    End If
                Catch ex As Exception
                    logText &= ex.Message & System.Environment.NewLine
                End Try
            Next

            'HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Control\Session Manager
            Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Control\Session Manager", "PendingFileRenameOperations", newPendingRenames.ToArray)
        Catch ex As Exception
            logText &= ex.Message & System.Environment.NewLine
        End Try
    End Sub

    ''' <summary>
    ''' Whatever cannot be removed now is scheduled for deletion at reboot. Errors are ignored, so
    ''' uninstall always continues.
    ''' </summary>
    Private Sub MyInstaller_BeforeUninstalling(sender As Object, e As System.Configuration.Install.InstallEventArgs)
        Try
            Dim installLocation As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            Call _DeleteDirectory(installLocation)
            Dim installDirectory As New IO.DirectoryInfo(installLocation)
            ' A reboot-time directory delete succeeds only if the folder is empty by then.
            If installDirectory.Exists Then Call MoveFileEx(installLocation, Nothing, MoveFileFlags.MOVEFILE_DELAY_UNTIL_REBOOT)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Recursive and depth-first. Files whose names start with the listed prefixes are kept, so
    ''' this folder often remains.
    ''' </summary>
    Private Sub _DeleteDirectory(ByVal targetDirectory As String)
        'Delete this directory if it exists
        If Not targetDirectory Is Nothing Then
            If System.IO.Directory.Exists(targetDirectory) Then
                'Get the list of files in this directory and delete them
                For Each fileName As String In System.IO.Directory.GetFiles(targetDirectory)
                    Dim fileNameOnly As String = System.IO.Path.GetFileName(fileName)
                    Try
                        If Not (fileNameOnly.StartsWith("DocuProUpdater") Or fileNameOnly.StartsWith("DocuProShell") Or fileNameOnly.StartsWith("WcfDocuProUpdater") Or fileNameOnly.StartsWith("Shell")) Then System.IO.File.Delete(fileName)
                    Catch ex As Exception
                        Try
                            ' A failed delete, such as a locked file, is retried at the next
                            ' reboot.
                            Call MoveFileEx(fileName, Nothing, MoveFileFlags.MOVEFILE_DELAY_UNTIL_REBOOT)
                        Catch ex2 As Exception
                        End Try
                    End Try

                Next

                For Each subDirectory As String In System.IO.Directory.GetDirectories(targetDirectory)
                    Call _DeleteDirectory(subDirectory)
                Next

                ' Non-recursive delete fails while anything remains; the failure is ignored.
                Try
                    'Delete this directory
                    System.IO.Directory.Delete(targetDirectory)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

End Class
