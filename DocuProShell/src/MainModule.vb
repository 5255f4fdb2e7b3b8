Imports DocuProShell.Classes

Module MainModule
    <STAThread()>
    Public Sub Main(Optional args() As String = Nothing)
        Dim origForm As New StartSplash
        Dim origArgs() As String
        origArgs = Environment.GetCommandLineArgs

        If args IsNot Nothing AndAlso args.Count > 0 Then
            origForm.InstallPathArgument = args(0)
            origForm.FromInstaller = True

            If args.Count >= 3 Then
                origForm.SpoofedUser = (args(2) = "true")
            End If
        End If

        Application.Run(origForm)
    End Sub

    ''' <summary>
    ''' True only when the user's domain name matches, ignoring case. A failed lookup gives False.
    ''' </summary>
    Public Function IsRunningLocal(Optional ignoreCheckBox As Boolean = False) As Boolean
        Dim dnsTests As Boolean

        Try
            dnsTests = (Environment.UserDomainName.Equals("DEVDOMAIN", StringComparison.OrdinalIgnoreCase))
        Catch ex As PlatformNotSupportedException
            dnsTests = False
        Catch ex As InvalidOperationException
            dnsTests = False
        End Try

        Return dnsTests
    End Function

End Module
