Imports System.Configuration
Imports System.IO
Imports DocuProShell.UpdaterService

Namespace WcfDocuProUpdater

    ''' <summary>
    ''' The update service that ServiceMain hosts. It does the shell's writes in the service's own
    ''' account: the install folder's files, the run's log and the shell's appSettings.
    ''' </summary>
    Public Class DocuProUpdaterService
        Implements IDocuProUpdaterService

        ''' <summary>
        ''' Callers poll this until it answers True, which shows the channel is up; it does no other
        ''' work.
        ''' </summary>
        Public Function SayHello() As Boolean Implements IDocuProUpdaterService.SayHello
            Return True
        End Function

        Public Function SetLog(ByVal logFile As String) As Boolean Implements IDocuProUpdaterService.SetLog
            Try
                ' File.Create returns an open stream, and Dispose closes it at once so that later
                ' WriteLog calls can open the file; an existing log is left as it is, not emptied.
                If Not File.Exists(logFile) Then File.Create(logFile).Dispose()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function WriteLog(ByVal logFile As String, ByVal logEntry As String) As Boolean Implements IDocuProUpdaterService.WriteLog
            Try
                ' AppendAllLines creates a missing file and ends the entry with a line break, so
                ' each call adds exactly one line.
                File.AppendAllLines(logFile, {logEntry})
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' On failure the exception's message goes to logFile, ahead of the caller's own line.
        ''' </summary>
        Public Function CopyFile(ByVal sourceFile As String, ByVal targetFile As String, ByVal logFile As String) As Boolean Implements IDocuProUpdaterService.CopyFile
            Try
                File.Copy(sourceFile, targetFile, True)
                Return True
            Catch ex As Exception
                ' WriteLog catches its own failure, so an unwritable log still leaves this method
                ' returning False.
                WriteLog(logFile, ex.Message)
                Return False
            End Try
        End Function

        Public Function CopyStream(ByRef sourceData() As Byte, ByVal targetFile As String, ByVal logFile As String) As Boolean Implements IDocuProUpdaterService.CopyStream
            Try
                ' WriteAllBytes replaces any existing target entirely; a missing parent folder
                ' throws, so nothing is written and the message is logged.
                File.WriteAllBytes(targetFile, sourceData)
                Return True
            Catch ex As Exception
                WriteLog(logFile, ex.Message)
                Return False
            End Try
        End Function

        Public Function WriteUpdatePath(ByVal updateSourcePath As String, ByVal applicationFile As String) As Boolean Implements IDocuProUpdaterService.WriteUpdatePath
            Return _SaveSetting(applicationFile, "UpdatePath", updateSourcePath)
        End Function

        Public Function WriteLastUpdate(ByVal applicationPath As String, ByVal lastUpdate As String) As Boolean Implements IDocuProUpdaterService.WriteLastUpdate
            Return _SaveSetting(applicationPath, "LastUpdate", lastUpdate)
        End Function

        Public Function GetUpdatePath(ByVal applicationPath As String) As String Implements IDocuProUpdaterService.GetUpdatePath
            ' Reads the same .config of applicationPath that WriteUpdatePath writes, so a value
            ' saved there is read back here.
            Return ConfigurationManager.OpenExeConfiguration(applicationPath).AppSettings.Settings("UpdatePath").Value
        End Function

        Public Function LaunchApplication(ByVal applicationPath As String) As Boolean Implements IDocuProUpdaterService.LaunchApplication
            Try
                ' Starts the program in the service's own account; a missing file throws and gives
                ' False, and a start that reuses a process gives Nothing, also False.
                Return Process.Start(applicationPath) IsNot Nothing
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Stores the value the way ServiceMain stores ServiceAddress: the key must already exist.
        ''' </summary>
        Private Function _SaveSetting(ByVal applicationPath As String, ByVal key As String, ByVal value As String) As Boolean
            Try
                Dim configFile = ConfigurationManager.OpenExeConfiguration(applicationPath)
                ' For a key absent from appSettings the indexer gives Nothing, so setting Value
                ' throws and the method returns False; no key is ever added.
                configFile.AppSettings.Settings(key).Value = value
                ' Save writes the change back into applicationPath's .config file.
                configFile.Save()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class

End Namespace
