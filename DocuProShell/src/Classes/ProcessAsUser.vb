Imports System.Runtime.InteropServices

Namespace Classes
''' <summary>
''' Starts a command line in the session of the user logged on at the console. Setup runs as the
''' system account, and the program it starts must run as that user, on the interactive desktop.
''' </summary>
Public Class ProcessAsUser

    Private Const MAXIMUM_ALLOWED As UInteger = &H2000000UI
    Private Const CREATE_NEW_CONSOLE As UInteger = &H10UI

    <DllImport("kernel32.dll")>
    Private Shared Function WTSGetActiveConsoleSessionId() As UInteger
    End Function

    <DllImport("wtsapi32.dll", SetLastError:=True)>
    Private Shared Function WTSQueryUserToken(sessionId As UInteger, ByRef token As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Private Shared Function DuplicateTokenEx(existingToken As IntPtr, desiredAccess As UInteger, ByRef tokenAttributes As SECURITY_ATTRIBUTES, impersonationLevel As SECURITY_IMPERSONATION_LEVEL, tokenType As TOKEN_TYPE, ByRef newToken As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function CreateProcessAsUser(token As IntPtr, applicationName As String, commandLine As String, ByRef processAttributes As SECURITY_ATTRIBUTES, ByRef threadAttributes As SECURITY_ATTRIBUTES, inheritHandles As Boolean, creationFlags As UInteger, environment As IntPtr, currentDirectory As String, ByRef startupInfo As STARTUPINFO, ByRef processInformation As PROCESS_INFORMATION) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CloseHandle(handle As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' True when the process started. The console user's token is made into a primary token for
    ''' CreateProcessAsUser; every handle is closed afterwards.
    ''' </summary>
    Public Shared Function Launch(commandLine As String) As Boolean
        Dim userToken As IntPtr = IntPtr.Zero
        Dim primaryToken As IntPtr = IntPtr.Zero
        Dim processInfo As New PROCESS_INFORMATION
        Try
            If Not WTSQueryUserToken(WTSGetActiveConsoleSessionId(), userToken) Then Return False

            Dim attributes As New SECURITY_ATTRIBUTES
            attributes.nLength = CUInt(Marshal.SizeOf(attributes))
            If Not DuplicateTokenEx(userToken, MAXIMUM_ALLOWED, attributes, SECURITY_IMPERSONATION_LEVEL.SecurityImpersonation, TOKEN_TYPE.TokenPrimary, primaryToken) Then Return False

            Dim startInfo As New STARTUPINFO
            startInfo.cb = CUInt(Marshal.SizeOf(startInfo))
            startInfo.lpDesktop = "winsta0\default"
            Return CreateProcessAsUser(primaryToken, Nothing, commandLine, attributes, attributes, False, CREATE_NEW_CONSOLE, IntPtr.Zero, Nothing, startInfo, processInfo)
        Finally
            For Each handle As IntPtr In {processInfo.hThread, processInfo.hProcess, primaryToken, userToken}
                If handle <> IntPtr.Zero Then CloseHandle(handle)
            Next
        End Try
    End Function

End Class
End Namespace
