Imports DocuProShell.Classes

Module MainModule
    <STAThread()>
    Public Sub Main(Optional args() As String = Nothing)
        ' The arguments are set on the splash form before Application.Run starts the message loop
        ' with it.
        Dim splashForm As New StartSplash

        ' Any argument marks a start from the installer, with args(0) as the install path; args(1)
        ' is not read here, and SpoofedUser is set only with three or more arguments, True only
        ' for exactly "true", so "True" gives False.
        If args IsNot Nothing AndAlso args.Count > 0 Then
            splashForm.InstallPathArgument = args(0)
            splashForm.FromInstaller = True

            If args.Count >= 3 Then
                splashForm.SpoofedUser = (args(2) = "true")
            End If
        End If

        Application.Run(splashForm)
    End Sub

    ''' <summary>
    ''' True only when the user's domain name matches, ignoring case. A failed lookup gives False.
    ''' </summary>
    Public Function IsRunningLocal(Optional ignoreCheckBox As Boolean = False) As Boolean
        Dim isDevDomain As Boolean

        Try
            ' Only these two exceptions count as no match; any other exception from the lookup
            ' reaches the caller.
            isDevDomain = (Environment.UserDomainName.Equals("DEVDOMAIN", StringComparison.OrdinalIgnoreCase))
        Catch ex As PlatformNotSupportedException
            isDevDomain = False
        Catch ex As InvalidOperationException
            isDevDomain = False
        End Try

        Return isDevDomain
    End Function

End Module
