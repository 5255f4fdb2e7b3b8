Imports System.Configuration
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.ServiceModel
Imports System.ServiceProcess
Imports System.Security.Permissions
Imports DocuProShell.Classes
Imports DocuProShell.UpdaterService
Imports System.Diagnostics

''' <summary>
''' Splash form that, once shown, makes sure the updater service answers, works out the update
''' source folder, copies changed program files into this executable's own folder through that
''' service, and then launches the main executable. The Shown handler runs _SetPaths on the UI
''' thread, because it may open dialogs. Only when _SetPaths succeeds does the handler start the
''' background worker, whose DoWork calls _StartUpdate with a flag that turns the prerequisite check
''' on or off. _SetPaths fills _updateSource, _targetPath and _logFile, which the worker and the
''' completion handler read later, and _clientFaulted carries the service's reachability from one
''' step to the next. Status text flows back through ReportProgress to the label, and
''' RunWorkerCompleted then launches, asks about missing prerequisites, or exits.
''' </summary>
Public Class StartSplash

#Region "Constructor"

    Public Sub New()
        InitializeComponent()
        ' The LastUpdate app setting is read once at construction. A missing key compares equal to
        ' an empty string in VB, so a missing or empty value leaves the label blank rather than
        ' showing a bare prefix.
        LastUpdateLabel.Text = ConfigurationManager.AppSettings.Get("LastUpdate")
        If LastUpdateLabel.Text <> "" Then LastUpdateLabel.Text = "Last Updated: " & LastUpdateLabel.Text
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Used only when the UpdatePath setting holds the literal checked in _SetPaths. An empty
    ''' string or the literal "empty" count as no path, and each asterisk in it is turned into a
    ''' space.
    ''' </summary>
    Public Property InstallPathArgument As String
    ''' <summary>
    ''' When set, the main program is launched through ProcessAsUser instead of Process.Start, and a
    ''' launch failure ends with an error box instead of a second attempt.
    ''' </summary>
    Public Property FromInstaller As Boolean

    ''' <summary>
    ''' When set, _OpenDocuPro shows a permission error and does not launch the main program.
    ''' </summary>
    Public Property SpoofedUser As Boolean

    ''' <summary>
    ''' Reports progress so _StartUpdate can push status text from the worker thread to the label;
    ''' the user state carries the text and the percentage passed is always zero.
    ''' </summary>
    Private WithEvents UpdateBackgroundWorker As New BackgroundWorker With {.WorkerReportsProgress = True, .WorkerSupportsCancellation = True}

#End Region

#Region "Private Variables"

    ''' <summary>
    ''' _targetPath is the folder holding this executable and is where updated files are written;
    ''' _updateSource is the folder updates are read from. Both are set in _SetPaths before the
    ''' worker starts.
    ''' </summary>
    Private _targetPath As String = String.Empty
    Private _updateSource As String = String.Empty
    Private _logFile As String = String.Empty
    ''' <summary>
    ''' Set whenever a SayHello probe throws or leaves the channel faulted. Once True, _StartUpdate
    ''' skips its own probe and all copying, and the catch blocks in both methods return instead of
    ''' rethrowing.
    ''' </summary>
    Private _clientFaulted As Boolean = False
    ''' <summary>
    ''' Set by StartDelayTimer. Until then, launching and the fatal-message path each add a fixed
    ''' two-second sleep first.
    ''' </summary>
    Private _startTimePassed As Boolean = False

    ''' <summary>
    ''' The shell's executable and config names are compared case-insensitively in the copy loop, so
    ''' those two files are never replaced by an update.
    ''' </summary>
    Private Const update_service_name As String = "DocuProUpdater"
    Private Const shell_exe_file_name As String = "DocuProShell.exe"
    Private Const shell_config_file_name As String = "DocuProShell.exe.config"

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Asks the Service Control Manager to start the updater service when it is not already
    ''' running. Start only issues the request and does not wait for the Running state, so the
    ''' SayHello probe that follows may still fail while the service starts. An
    ''' InvalidOperationException, such as for a service that is not installed, is caught and left
    ''' for that probe to reveal.
    ''' </summary>
    Private Sub _AttemptVerifyService()
        Try
            Using _sc As ServiceController = New ServiceController(update_service_name)
                If _sc.Status <> ServiceControllerStatus.Running Then
                    _sc.Start()
                End If
            End Using
        Catch ex As InvalidOperationException

        Catch ex As NotImplementedException
            ' Where there is no service manager, the WCF call that follows tells whether the service runs.
        End Try
    End Sub

    ''' <summary>
    ''' Resolves where updates come from and where they go, confirms the updater service answers,
    ''' and returns True only when it does and an update folder has been settled. A False result
    ''' makes the Shown handler exit the application before any copying.
    ''' </summary>
    Private Function _SetPaths() As Boolean
        _updateSource = ConfigurationManager.AppSettings.Get("UpdatePath")
        ' The install target is the folder of the running assembly, so updates land beside this
        ' executable and the log file sits there too.
        _targetPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
        _logFile = Path.Combine(_targetPath, "LogFile.txt")
        Dim promptedForPath As Boolean = False


        Try
            _AttemptVerifyService()
            ' The endpoint comes from the ServiceAddress app setting; unlike _StartUpdate, this
            ' binding keeps its default size and reader quotas.
            Dim endpointAddress As System.ServiceModel.EndpointAddress = New EndpointAddress(ConfigurationManager.AppSettings("ServiceAddress"))
            Dim binding As NetTcpBinding = New NetTcpBinding()
            Using client As DocuProUpdaterServiceClient = New DocuProUpdaterServiceClient(binding, endpointAddress)
                Try
                    ' SayHello is the reachability probe: either a throw or a channel left in the
                    ' Faulted state marks the service as unusable.
                    client.SayHello()
                    _clientFaulted = (client.InnerChannel.State = CommunicationState.Faulted)
                Catch ex As Exception
                    _clientFaulted = True
                End Try

                If Not _clientFaulted Then
                    ' When UpdatePath holds this literal, the source folder comes from
                    ' InstallPathArgument or from the user instead. WriteUpdatePath is then called
                    ' with that folder and this executable's location.
                    If _updateSource = "xxx" Then
                        If (InstallPathArgument <> "" And InstallPathArgument <> "empty") Then
                            ' Each asterisk becomes a space, e.g. C:\Update*Files becomes
                            ' C:\Update Files.
                            _updateSource = InstallPathArgument.Replace("*", " ")
                            client.WriteUpdatePath(_updateSource, Assembly.GetExecutingAssembly.Location)
                        Else
                            promptedForPath = True
                            Using pathForm As New UpdatePathForm
                                ' Cancelling the dialog is final: the method returns False and the
                                ' application exits without copying anything.
                                If pathForm.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                                    _updateSource = pathForm.UpdateDirectory
                                    client.WriteUpdatePath(_updateSource, Assembly.GetExecutingAssembly.Location)
                                Else
                                    MessageBox.Show("You cannot begin using Document Pro without selecting a location for the source files.", "Cannot Start", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    Return False
                                End If
                            End Using
                        End If
                    Else
                        ' DirectoryInfo.Exists is also False when the folder cannot be reached or
                        ' read. In that case the dialog reopens pre-filled with the old path, and
                        ' only an accepted path is sent to WriteUpdatePath.
                        If Not New DirectoryInfo(_updateSource).Exists Then
                            promptedForPath = True
                            Using pathForm As New UpdatePathForm
                                pathForm.UpdateDirectory = _updateSource
                                If pathForm.ShowDialog = Windows.Forms.DialogResult.OK Then
                                    _updateSource = pathForm.UpdateDirectory
                                    client.WriteUpdatePath(_updateSource, Assembly.GetExecutingAssembly.Location)
                                Else
                                    MessageBox.Show("The installation path could not be accessed. Please enter a valid path or contact support for assistance.", "Invalid Directory", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    Return False
                                End If
                            End Using
                        End If
                    End If
                End If

                ' SetLog hands the service the same log path that every later WriteLog call
                ' passes.
                If Not _clientFaulted Then
                    client.SetLog(_logFile)
                Else
                    MessageBox.Show("Unable to start Document Pro because the Document Pro Update Service is not running.", "Cannot Start", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
            End Using
        Catch ex As Exception
            ' An unexpected error while the service is reachable propagates to the Shown handler.
            ' Once the service is known to be faulted, every exception here ends in a False
            ' result.
            If Not _clientFaulted Then
                Throw ex
            Else
                If promptedForPath Then
                    Return False
                End If
            End If
        End Try

        Return Not _clientFaulted
    End Function

    ''' <summary>
    ''' Runs on the worker thread. It probes the service again, optionally checks prerequisites,
    ''' then compares the server's product definition with what is installed in _targetPath and
    ''' sends each changed file through the service. The returned Status drives RunWorkerCompleted:
    ''' IsUpdated and IsComplete launch the program, a warning with prerequisites prompts the user,
    ''' and any other status ends the application.
    ''' </summary>
    Private Function _StartUpdate(checkPrerequisites As Boolean) As UpdateCompleteResult
        Dim skipProcessCheck As Boolean
        Dim updateCarriedOut As Boolean = False
        Dim result As New UpdateCompleteResult
        Try

            _AttemptVerifyService()
            Dim endpointAddress As EndpointAddress = New EndpointAddress(ConfigurationManager.AppSettings("ServiceAddress"))
            Dim binding As NetTcpBinding = New NetTcpBinding()
            ' Quotas are lifted to Int32.MaxValue because CopyStream carries whole file contents
            ' in one message, and large messages would otherwise be refused by this side's default
            ' size and reader limits.
            binding.MaxReceivedMessageSize = Int32.MaxValue
            binding.ReaderQuotas.MaxArrayLength = Int32.MaxValue
            binding.ReaderQuotas.MaxBytesPerRead = Int32.MaxValue
            binding.ReaderQuotas.MaxStringContentLength = Int32.MaxValue
            binding.ReaderQuotas.MaxDepth = Int32.MaxValue
            Dim client As New DocuProUpdaterServiceClient(binding, endpointAddress)
            Try
                ' When the service is already marked faulted, the probe is skipped and so is all
                ' work below, so the result keeps the status it was created with.
                If Not _clientFaulted Then
                    Try
                        client.SayHello()
                        _clientFaulted = (client.InnerChannel.State = CommunicationState.Faulted)
                    Catch ex As Exception
                        _clientFaulted = True
                        result.Status = DocumentProUpdateCompletedStatus.IsError
                    End Try
                End If

                If Not _clientFaulted Then
                    Try
                        ' Update files live in an "Install Files" subfolder of the source, beside
                        ' the ProductDefinition.xml that lists them.
                        Dim sourceInstallDir As String = IO.Path.Combine(_updateSource, "Install Files")
                        Dim sourceProductDefinitionPath As String = Path.Combine(sourceInstallDir, "ProductDefinition.xml")

                        ' Without a product definition nothing can be compared. Returning
                        ' IsWarning with no prerequisites sends RunWorkerCompleted down its
                        ' generic path, which shows a message and exits.
                        If Not File.Exists(sourceProductDefinitionPath) Then
                            MessageBox.Show("The product definition is missing from your installation folder. Please contact support for assistance.", "Missing Definition", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            result.Status = DocumentProUpdateCompletedStatus.IsWarning
                            Return result
                        End If

                        If checkPrerequisites Then
                            _ProcessPrerequisites(sourceProductDefinitionPath, result, client)
                        End If

                        ' Any prerequisite text stops the update before copying. The user then
                        ' decides in RunWorkerCompleted whether to rerun the worker with
                        ' checkPrerequisites False.
                        If Not String.IsNullOrWhiteSpace(result.PrerequisiteMessage) Then
                            result.Status = DocumentProUpdateCompletedStatus.IsWarning
                            Return result
                        End If

                        Dim serverDefinitionFiles = ProductDefinition.GetServerDefinition(sourceProductDefinitionPath)
                        If Not serverDefinitionFiles Is Nothing Then
                            ' Installed files are matched by both Name and Location. A matched
                            ' entry is removed from currentInstallFiles, so each installed entry
                            ' can match only one server entry.
                            Dim currentInstallFiles As List(Of UpdateFileElement) = ProductDefinition.GetCurrent(_targetPath)
                            For Each serverDefFile As UpdateFileElement In serverDefinitionFiles
                                Dim foundCurrentFile As UpdateFileElement = currentInstallFiles.FirstOrDefault(Function(x) x.Name = serverDefFile.Name And x.Location = serverDefFile.Location)
                                ' skipFile starts False, so a server entry with no installed match
                                ' is always copied. A match is skipped only when both Version and
                                ' Size agree; e.g. equal versions with sizes 1200 and 1350 still
                                ' copy.
                                Dim skipFile As Boolean = False
                                If foundCurrentFile IsNot Nothing Then
                                    currentInstallFiles.Remove(foundCurrentFile)
                                    If serverDefFile.Name.Equals(shell_exe_file_name, StringComparison.OrdinalIgnoreCase) OrElse serverDefFile.Name.Equals(shell_config_file_name, StringComparison.OrdinalIgnoreCase) Then
                                        'Always ignore replacing the Shell exe config file
                                        skipFile = True
                                    ElseIf foundCurrentFile.Version = serverDefFile.Version And foundCurrentFile.Size = serverDefFile.Size Then
                                        skipFile = True
                                    End If
                                End If

                                If Not skipFile Then
                                    Dim destinationPath As String = Path.Combine(_targetPath, serverDefFile.Name)
                                    Dim sourceFilePath As String = Path.Combine(sourceInstallDir, serverDefFile.Name)
                                    ' Both paths are compared after normalisation. A definition
                                    ' Name that climbs out with .. or is rooted elsewhere
                                    ' (Path.Combine returns a rooted second part as is) is logged
                                    ' and skipped instead of copied.
                                    If Not _IsInsideFolder(_targetPath, destinationPath) OrElse Not _IsInsideFolder(sourceInstallDir, sourceFilePath) Then
                                        client.WriteLog(_logFile, "Skipped " & serverDefFile.Name & " because it resolves outside the installation folder. (" & Now.ToShortDateString & " " & Now.ToLongTimeString & ")")
                                        Continue For
                                    End If
                                    ' Before each copy, the update stops with IsError while any
                                    ' process with the main executable's name is running. The
                                    ' check is reached only when a file needs copying, so an
                                    ' up-to-date install still launches while another instance is
                                    ' open.
                                    If Not skipProcessCheck Then
                                        Dim processes() As Process = System.Diagnostics.Process.GetProcessesByName("DocuPro")
                                        If processes.Count > 0 Then
                                            MessageBox.Show("Document Pro needs to update.  However, another instance of Document Pro is running on your workstation." & System.Environment.NewLine & System.Environment.NewLine & "Please close all instances of Document Pro and try running again.  If this problem persists, you may need to restart your computer to finish updating." & System.Environment.NewLine & System.Environment.NewLine & "Please contact support if you require assistance.", "Cannot Update", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                            result.Status = DocumentProUpdateCompletedStatus.IsError
                                            Return result
                                        End If
                                    End If
                                    UpdateBackgroundWorker.ReportProgress(0, "Installing updates...")
                                    updateCarriedOut = True
                                    ' The bytes are read here by this process and the service
                                    ' writes them to the destination. A False reply means the
                                    ' service could not write the file, and the user is told files
                                    ' are locked or in use.
                                    Dim fileCopyToTarget As Boolean = client.CopyStream(File.ReadAllBytes(sourceFilePath), destinationPath, _logFile)
                                    If (Not fileCopyToTarget) Then
                                        client.WriteLog(_logFile, "Failed writing " & destinationPath & ".  See exception above. (" & Now.ToShortDateString & " " & Now.ToLongTimeString & ")")
                                        MessageBox.Show("Some of the files Document Pro needs to update are currently locked or in use.  Please ensure that there are no instances of Document Pro running and try again." & System.Environment.NewLine & System.Environment.NewLine & "If this problem persists, you may need to restart your computer to finish updating." & System.Environment.NewLine & System.Environment.NewLine & "Please contact support if you require assistance.", "Cannot Update", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                        result.Status = DocumentProUpdateCompletedStatus.IsError
                                        Return result
                                    End If
                                End If
                            Next

                            ' The timestamp is sent only when at least one file was copied, and
                            ' the status text tells the user whether an update happened.
                            If updateCarriedOut Then
                                client.WriteLastUpdate(Assembly.GetExecutingAssembly.Location, Now.ToShortDateString & " " & Now.ToShortTimeString)
                                UpdateBackgroundWorker.ReportProgress(0, "Update successful")
                            Else
                                UpdateBackgroundWorker.ReportProgress(0, "Starting Document Pro")
                            End If
                        End If

                        client.WriteLog(_logFile, "Successfully wrote  -- " & Now.ToShortDateString & " " & Now.ToLongTimeString)
                    Catch ex As Exception
                        ' The error text is logged through the service before rethrowing, so the
                        ' outer catches below still classify the exception.
                        client.WriteLog(_logFile, ex.Message)
                        Throw
                    End Try

                    Try
                        ' A missing per-user settings file in My Documents is seeded from the
                        ' source's Defaults folder, also written through the service. An existing
                        ' settings file is left as it is.
                        Dim userSettingsFile As String = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyDocuments, "DocuProSettings.dpx")
                        If Not File.Exists(userSettingsFile) Then
                            Dim sourceDefaultSettingsFile As String = IO.Path.Combine(Path.Combine(_updateSource, "Defaults"), "DocuProSettings.dpx")
                            If File.Exists(sourceDefaultSettingsFile) Then
                                client.CopyStream(File.ReadAllBytes(sourceDefaultSettingsFile), userSettingsFile, _logFile)
                            End If
                        End If
                        ' The final status is set only here. A failure while seeding settings
                        ' shows its message and leaves Status as it was when the result was
                        ' created.
                        If updateCarriedOut Then
                            result.Status = DocumentProUpdateCompletedStatus.IsUpdated
                        Else
                            result.Status = DocumentProUpdateCompletedStatus.IsComplete
                        End If
                    Catch ex As Exception
                        MessageBox.Show($"Error attempting to get user settings file: {ex.ToString}. User MyDocuments Folder: {My.Computer.FileSystem.SpecialDirectories.MyDocuments}", "Error Opening Document Pro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
            Finally
                ' The client is disposed in Finally on every path, including the early Returns
                ' inside the copy loop.
                If client IsNot Nothing Then
                    CType(client, IDisposable).Dispose()
                End If
            End Try
        Catch ex As UnauthorizedAccessException
            ' Denied reads on the source, such as File.ReadAllBytes, become IsError with a message
            ' naming the update source folder.
            MessageBox.Show("Encountered a permissions issue when accessing:" & System.Environment.NewLine & _updateSource & System.Environment.NewLine & System.Environment.NewLine & "Please ensure that the current user has read access to the installation file folder.", "Access Denied", MessageBoxButtons.OK, MessageBoxIcon.Error)
            result.Status = DocumentProUpdateCompletedStatus.IsError
            Return result
        Catch ex As FileNotFoundException
            MessageBox.Show("Encountered an issue accessing a file:" & System.Environment.NewLine & _updateSource & System.Environment.NewLine & System.Environment.NewLine & String.Format("File: {0}", ex.FileName) & System.Environment.NewLine & System.Environment.NewLine & String.Format("User MyDocuments Folder: {0}", My.Computer.FileSystem.SpecialDirectories.MyDocuments), "File Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
            result.Status = DocumentProUpdateCompletedStatus.IsError
        Catch ex As Exception
            ' Other exceptions are rethrown only while the service is reachable, and a message
            ' containing "access is denied" is first treated like UnauthorizedAccessException.
            ' With a faulted service the exception is dropped and the result is returned as is.
            If Not _clientFaulted Then
                If ex.Message.ToLower.Contains("access is denied") Then
                    MessageBox.Show("Encountered a permissions issue when accessing:" & System.Environment.NewLine & _updateSource & System.Environment.NewLine & System.Environment.NewLine & "Please ensure that the current user has read access to the installation file folder.", "Access Denied", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    result.Status = DocumentProUpdateCompletedStatus.IsError
                    Return result
                Else
                    ' The rethrown exception is caught by DoWork and raised again on the UI thread
                    ' by RunWorkerCompleted.
                    Throw ex
                End If
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Normalises both paths and tests for a case-insensitive prefix, with the base ending in
    ''' exactly one separator. So C:\App accepts C:\App\lib\a.dll but not C:\AppData\a.dll, and
    ''' C:\App\..\x.dll resolves to C:\x.dll and fails.
    ''' </summary>
    Private Function _IsInsideFolder(baseFolder As String, candidatePath As String) As Boolean
        Dim basePath As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim fullPath As String = Path.GetFullPath(candidatePath)
        Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub _AppendLog(message As String)
        File.AppendAllLines(_logFile, {message})
    End Sub

    ''' <summary>
    ''' Builds the list of missing prerequisites from the product definition, logging each check
    ''' through the service. The combined message is stored on returnResult only when at least one
    ''' prerequisite is missing. A prerequisite whose check type matches none of the four branches
    ''' is neither checked nor reported.
    ''' </summary>
    Private Sub _ProcessPrerequisites(productDefinitionPath As String, returnResult As UpdateCompleteResult, client As DocuProUpdaterServiceClient)
        Dim outputMessage As New System.Text.StringBuilder
        Dim prerequisiteInstallFiles As List(Of PreRequisiteElement) = ProductDefinition.GetPrerequisites(productDefinitionPath)
        ' The header is always built but discarded when nothing is missing, which keeps
        ' PrerequisiteMessage empty so _StartUpdate goes on to copy.
        outputMessage.AppendLine("The following prerequisites are not installed:")
        outputMessage.AppendLine()
        For Each prereq As PreRequisiteElement In prerequisiteInstallFiles
            Dim installationRegistryCheckResult As Boolean
            client.WriteLog(_logFile, $"{System.Environment.NewLine}Checking prerequisite {prereq.FriendlyName} existence")

            ' A registry-key check passes if any one listed key opens. The loop stops at the first
            ' key found and closes it.
            If prereq.ExistenceCheck = PreRequisiteExistenceCheckType.RegistryKey Then
                installationRegistryCheckResult = False
                For Each regKeyProd In prereq.RegistryKeys
                    client.WriteLog(_logFile, $"     Checking registry key {regKeyProd.RegistryKey} existence")
                    Dim registryKey As Microsoft.Win32.RegistryKey = RegistryHelpers.GetRegistryKey(regKeyProd.RegistryKey)

                    If registryKey IsNot Nothing Then
                        client.WriteLog(_logFile, $"        Registry key {regKeyProd.RegistryKey} found")
                        installationRegistryCheckResult = True
                        registryKey.Close()
                        Exit For
                    Else
                        client.WriteLog(_logFile, $"        Registry key {regKeyProd.RegistryKey} not found")
                    End If
                Next

                If installationRegistryCheckResult = False Then
                    returnResult.HasPrerequisites = True
                    outputMessage.AppendLine($"{prereq.FriendlyName}: {prereq.UpdateFileName}")
                    client.WriteLog(_logFile, $"        {prereq.FriendlyName}: {prereq.UpdateFileName} is not installed")
                Else
                    client.WriteLog(_logFile, $"        {prereq.FriendlyName}: {prereq.UpdateFileName} is installed")
                End If
            ElseIf prereq.ExistenceCheck = PreRequisiteExistenceCheckType.RegistrySubKeyValue Then
                ' A value check passes if any listed key's value matches. A missing value, or a
                ' compare type other than String or Numeric, leaves that key counted as not
                ' matching.
                installationRegistryCheckResult = False
                For Each regKeyProd In prereq.RegistryKeys
                    client.WriteLog(_logFile, $"     Checking registry key {regKeyProd.RegistryKey} subkey {regKeyProd.RegistrySubkey} value")
                    Dim registrySubkeyValue As Object = RegistryHelpers.GetRegistryValue(regKeyProd.RegistryKey, regKeyProd.RegistrySubkey)

                    If registrySubkeyValue IsNot Nothing Then
                        client.WriteLog(_logFile, $"        Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} value = {registrySubkeyValue.ToString}")
                        If regKeyProd.RegistrySubkeyCompareDataType = PreRequisiteRegistrySubkeyCompareDataType.String Then
                            client.WriteLog(_logFile, $"        Checking Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} string comparison")
                            ' String values match case-insensitively. Unlike the numeric cases,
                            ' the loop keeps going after a match, but the result stays True
                            ' because nothing in the loop resets it.
                            If registrySubkeyValue.ToString.Equals(regKeyProd.RegistrySubkeyCompareValue, StringComparison.OrdinalIgnoreCase) Then
                                installationRegistryCheckResult = True
                                client.WriteLog(_logFile, $"        Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} equals compare value.")
                            Else
                                client.WriteLog(_logFile, $"        Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} does not equasl compare value.")
                            End If
                        ElseIf regKeyProd.RegistrySubkeyCompareDataType = PreRequisiteRegistrySubkeyCompareDataType.Numeric Then
                            ' The numeric comparison runs only when the operator and compare value
                            ' are present and both sides are numeric once dots are removed.
                            ' Otherwise that key counts as not matching, with no log line.
                            If (Not (String.IsNullOrWhiteSpace(regKeyProd.RegistrySubkeyCompareDataType))) AndAlso (Not (String.IsNullOrWhiteSpace(regKeyProd.RegistrySubkeyCompareValue))) AndAlso (Not (String.IsNullOrWhiteSpace(regKeyProd.RegistrySubkeyCompareOperator))) AndAlso (IsNumeric(regKeyProd.RegistrySubkeyCompareValue)) AndAlso (IsNumeric(registrySubkeyValue.ToString.Replace(".", String.Empty))) Then
                                client.WriteLog(_logFile, $"        Checking Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} numeric comparison")
                                ' Dots are stripped before the conversion. For example, a registry
                                ' value of 4.7.2 becomes 472, so with the compare value 461 the >=
                                ' case passes.
                                Dim numericValue As Long = registrySubkeyValue.ToString.Replace(".", String.Empty)
                                ' Each operator case ends the key loop on the first match.
                                Select Case regKeyProd.RegistrySubkeyCompareOperator
                                    Case PreRequisiteRegistrySubkeyCompareOperator.GreaterThan
                                        client.WriteLog(_logFile, $"        Checking Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} > comparison")
                                        If numericValue > CLng(regKeyProd.RegistrySubkeyCompareValue) Then
                                            installationRegistryCheckResult = True
                                            client.WriteLog(_logFile, $"        Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} equals compare value.")
                                            Exit For
                                        Else
                                            client.WriteLog(_logFile, $"        Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} does not equasl compare value.")
                                        End If
                                    Case PreRequisiteRegistrySubkeyCompareOperator.GreaterThanOrEqualTo
                                        client.WriteLog(_logFile, $"        Checking Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} >= comparison")
                                        If numericValue >= CLng(regKeyProd.RegistrySubkeyCompareValue) Then
                                            installationRegistryCheckResult = True
                                            client.WriteLog(_logFile, $"        Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} equals compare value.")
                                            Exit For
                                        Else
                                            client.WriteLog(_logFile, $"        Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} does not equasl compare value.")
                                        End If
                                    Case PreRequisiteRegistrySubkeyCompareOperator.Equal
                                        client.WriteLog(_logFile, $"        Checking Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} = comparison")
                                        If numericValue = CLng(regKeyProd.RegistrySubkeyCompareValue) Then
                                            installationRegistryCheckResult = True
                                            client.WriteLog(_logFile, $"        Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} equals compare value.")
                                            Exit For
                                        Else
                                            client.WriteLog(_logFile, $"        Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} does not equasl compare value.")
                                        End If
                                    Case PreRequisiteRegistrySubkeyCompareOperator.LessThanOrEqualTo
                                        client.WriteLog(_logFile, $"        Checking Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} <= comparison")
                                        If numericValue <= CLng(regKeyProd.RegistrySubkeyCompareValue) Then
                                            installationRegistryCheckResult = True
                                            client.WriteLog(_logFile, $"        Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} equals compare value.")
                                            Exit For
                                        Else
                                            client.WriteLog(_logFile, $"        Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} does not equasl compare value.")
                                        End If
                                    Case PreRequisiteRegistrySubkeyCompareOperator.LessThan
                                        client.WriteLog(_logFile, $"        Checking Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} < comparison")
                                        If numericValue < CLng(regKeyProd.RegistrySubkeyCompareValue) Then
                                            installationRegistryCheckResult = True
                                            client.WriteLog(_logFile, $"        Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} equals compare value.")
                                            Exit For
                                        Else
                                            client.WriteLog(_logFile, $"        Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} does not equasl compare value.")
                                        End If
                                    Case PreRequisiteRegistrySubkeyCompareOperator.NotEqual
                                        client.WriteLog(_logFile, $"        Checking Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} <> comparison")
                                        If numericValue <> CLng(regKeyProd.RegistrySubkeyCompareValue) Then
                                            installationRegistryCheckResult = True
                                            client.WriteLog(_logFile, $"        Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} equals compare value.")
                                            Exit For
                                        Else
                                            client.WriteLog(_logFile, $"        Registry key {regKeyProd.RegistryKey}:{regKeyProd.RegistrySubkey} does not equasl compare value.")
                                        End If
                                End Select
                            End If
                        End If
                    End If
                Next

                If installationRegistryCheckResult = False Then
                    returnResult.HasPrerequisites = True
                    outputMessage.AppendLine($"{prereq.FriendlyName}: {prereq.UpdateFileName}")
                    client.WriteLog(_logFile, $"        {prereq.FriendlyName}: {prereq.UpdateFileName} is not installed")
                Else
                    client.WriteLog(_logFile, $"        {prereq.FriendlyName}: {prereq.UpdateFileName} is installed")
                End If
            ElseIf prereq.ExistenceCheck = PreRequisiteExistenceCheckType.File Then
                client.WriteLog(_logFile, $"     Checking for existence of file {prereq.FilePath}")
                ' A file check tests one path with File.Exists, which also returns False when the
                ' path cannot be accessed.
                If Not File.Exists(prereq.FilePath) Then
                    returnResult.HasPrerequisites = True
                    outputMessage.AppendLine($"{prereq.FriendlyName}: {prereq.UpdateFileName}")
                    client.WriteLog(_logFile, $"        {prereq.FriendlyName}: {prereq.UpdateFileName} is not installed")
                Else
                    client.WriteLog(_logFile, $"        {prereq.FriendlyName}: {prereq.UpdateFileName} is installed")
                End If
            ElseIf prereq.ExistenceCheck = PreRequisiteExistenceCheckType.Font Then
                ' A font prerequisite with a blank FontName is skipped and counts as installed.
                If Not String.IsNullOrWhiteSpace(prereq.FontName) Then
                    client.WriteLog(_logFile, $"     Checking for existence of Font {prereq.FontName}")
                    If Not IsFontInstalled(prereq.FontName) Then
                        returnResult.HasPrerequisites = True
                        outputMessage.AppendLine($"{prereq.FriendlyName}: {prereq.UpdateFileName}")
                        client.WriteLog(_logFile, $"        {prereq.FriendlyName}: {prereq.UpdateFileName} is not installed")
                    Else
                        client.WriteLog(_logFile, $"        {prereq.FriendlyName}: {prereq.UpdateFileName} is installed")
                    End If
                End If
            End If
        Next

        ' The trailing blank line separates the list from the question that RunWorkerCompleted
        ' appends.
        If returnResult.HasPrerequisites Then
            outputMessage.AppendLine()
            returnResult.PrerequisiteMessage = outputMessage.ToString
        End If
    End Sub

    ''' <summary>
    ''' Starts the main executable from the target folder with the argument true, then closes the
    ''' splash whether or not the launch worked.
    ''' </summary>
    Private Sub _OpenDocuPro(ByVal targetPath As String)
        If Not _startTimePassed Then
            ' Until StartDelayTimer has ticked, the launch first sleeps two seconds on the UI
            ' thread.
            System.Threading.Thread.Sleep(2000)
        End If
        If Directory.Exists(targetPath) Then
            Dim docuProExe As String = IO.Path.Combine(targetPath, "DocuPro.exe")
            Try
                If SpoofedUser Then
                    MessageBox.Show("Encountered a permission issue while trying to run Document Pro.  Please try running the application through desktop or Start Menu icons.", "Cannot Launch", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ElseIf FromInstaller Then
                    ' From an installer, the executable path and argument go to ProcessAsUser as
                    ' one command string.
                    ProcessAsUser.Launch(docuProExe & " true")

                Else
                    System.Diagnostics.Process.Start(docuProExe, "true")
                End If
            Catch ex As Exception
                If (FromInstaller) Then
                    MessageBox.Show("Encountered a permission error while trying to run Document Pro.  Please try running the application through desktop or Start Menu icons.", "Cannot Launch", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    ' Outside an installer, a failed start is tried once more with Process.Start,
                    ' and a second failure propagates out of this method.
                    System.Diagnostics.Process.Start(docuProExe, "true")
                End If
            End Try
        Else
            MessageBox.Show("Unable to locate application target path: " & targetPath, "Cannot Launch", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        Me.Close()
    End Sub

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Exceptions are stored as the result rather than left in e.Error, so RunWorkerCompleted can
    ''' tell them apart with a type test and rethrow them on the UI thread.
    ''' </summary>
    Private Sub UpdateBackgroundWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles UpdateBackgroundWorker.DoWork
        Try
            e.Result = _StartUpdate(e.Argument)
        Catch ex As Exception
            e.Result = ex
        End Try
    End Sub

    Private Sub UpdateBackgroundWorker_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles UpdateBackgroundWorker.ProgressChanged
        ' Only changed text is applied, and Refresh repaints the label at once instead of waiting
        ' for the next paint message.
        If StatusLabel.Text <> e.UserState.ToString Then
            StatusLabel.Text = e.UserState.ToString
            StatusLabel.Refresh()
        End If
    End Sub

    Private Sub UpdateBackgroundWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles UpdateBackgroundWorker.RunWorkerCompleted
        If TypeOf e.Result IsNot Exception Then
            Dim result As UpdateCompleteResult = e.Result
            Select Case result.Status
                Case DocumentProUpdateCompletedStatus.IsUpdated
                    ' After an update, a further two seconds pass before launching, so the "Update
                    ' successful" text stays on screen.
                    System.Threading.Thread.Sleep(2000)
                    _OpenDocuPro(_targetPath)

                Case DocumentProUpdateCompletedStatus.IsComplete
                    _OpenDocuPro(_targetPath)

                Case Else
                    ' Only a warning caused by missing prerequisites asks the user, and No is the
                    ' default button.
                    If result.Status = DocumentProUpdateCompletedStatus.IsWarning AndAlso result.HasPrerequisites Then
                        result.PrerequisiteMessage = $"{result.PrerequisiteMessage}{System.Environment.NewLine}Would you like to ignore this warning and continue anyway? If not an explorer window will open to the path of the prerequisite installers."
                        Dim promptResult = MessageBox.Show(Me, result.PrerequisiteMessage, "Prerequisite Check", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
                        ' No opens the Install Files\Prerequisites folder of the source in
                        ' Explorer and exits. Yes reruns the worker with checkPrerequisites False,
                        ' so the copy proceeds without the check.
                        If promptResult = Windows.Forms.DialogResult.No Then
                            Dim prereqPath = IO.Path.Combine(_updateSource, "Install Files", "Prerequisites")
                            System.Diagnostics.Process.Start(prereqPath)
                            Application.Exit()
                        Else
                            UpdateBackgroundWorker.RunWorkerAsync(False)
                        End If
                    Else
                        ' Any other status, including errors and a warning without prerequisites,
                        ' ends with the same service message and an exit.
                        If (Not _startTimePassed) Then
                            System.Threading.Thread.Sleep(2000)
                        End If
                        MessageBox.Show("Unable to start Document Pro because the Document Pro Update Service is not running.", "Cannot Start", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Application.Exit()
                    End If
            End Select
        Else
            ' Rethrows the worker's exception on the UI thread.
            Throw DirectCast(e.Result, Exception)
        End If
    End Sub

    Private Sub StartSplash_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' _SetPaths must finish before the worker starts, because it fills the paths the worker
        ' reads and may show dialogs that need the UI thread. True requests the prerequisite check
        ' on this first run.
        If _SetPaths() Then
            UpdateBackgroundWorker.RunWorkerAsync(True)
        Else
            Application.Exit()
        End If
    End Sub

    Private Sub StartDelay_Tick(sender As Object, e As EventArgs) Handles StartDelayTimer.Tick
        ' Only marks that the start delay has elapsed; the sleeps in _OpenDocuPro and
        ' RunWorkerCompleted read this flag.
        _startTimePassed = True
    End Sub

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' GDI+ substitutes another family when the requested one is missing. So the font counts as
    ''' installed only when the created font's name equals the request, ignoring case.
    ''' </summary>
    Public Function IsFontInstalled(ByVal FontName As String) As Boolean
        Using testFont = New Font(FontName, 10)
            Return String.Compare(FontName, testFont.Name, StringComparison.InvariantCultureIgnoreCase) = 0
        End Using
    End Function

#End Region

End Class
