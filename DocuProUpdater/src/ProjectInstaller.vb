' Installs the service and, once installation completes, starts the service named by
' DocuProUpdaterInstaller unless it is already reported running.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

Public Class ProjectInstaller
    Inherits Installer

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    Private Sub ProjectInstaller_AfterInstall(ByVal sender As System.Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles Me.AfterInstall
        Using ServiceController As ServiceController = New ServiceController(DocuProUpdaterInstaller.ServiceName)
            ' Asking an already running service to start raises an error, so the status is checked
            ' first.
            If ServiceController.Status <> ServiceControllerStatus.Running Then
                ServiceController.Start()
            End If
        End Using
    End Sub

End Class
