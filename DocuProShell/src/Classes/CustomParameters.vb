' Holds two installer settings, read either from an install context's parameters or from a
' saved-state dictionary, and exposes them as strings with fallback text when a value is missing
' or empty.
Namespace Classes
Public Class CustomParameters
    Private _databaseInstallPath As String = Nothing
    Public ReadOnly Property DatabaseInstallPath As String
        Get
            ' VB string equality treats Nothing as equal to "", so an unset path and an empty path
            ' both yield "empty".
            If _databaseInstallPath = "" Then
                Return "empty"
            Else
                Return _databaseInstallPath
            End If
        End Get
    End Property

    Private _requestFromSpoof As String = Nothing
    Public ReadOnly Property RequestFromSpoof As String
        Get
            If _requestFromSpoof = "" Then
                Return "false"
            Else
                Return _requestFromSpoof
            End If
        End Get
    End Property

#Region "Constructors"
    Public Sub New(ByVal installContext As System.Configuration.Install.InstallContext)
        _databaseInstallPath = installContext.Parameters("DatabaseInstallPath")
        _requestFromSpoof = installContext.Parameters("RequestFromSpoof")
    End Sub
    Public Sub New(ByVal savedState As IDictionary)
        ' Both values are read only when the path key is present; otherwise both stay Nothing and
        ' the properties return their fallbacks.
        If savedState.Contains(Keys.DatabaseInstallPath) Then
            _databaseInstallPath = DirectCast(savedState.Item(Keys.DatabaseInstallPath), String)
            _requestFromSpoof = DirectCast(savedState.Item(Keys.RequestFromSpoof), String)
        End If
    End Sub
#End Region

#Region "Constants"
    Public Class Keys
        Public Const DatabaseInstallPath As String = "DatabaseInstallPath"
        Public Const RequestFromSpoof As String = "RequestFromSpoof"
    End Class
#End Region

End Class
End Namespace
