<Global.System.ComponentModel.RunInstaller(True)> _
Partial Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.DocuProUpdaterProcessInstaller = New System.ServiceProcess.ServiceProcessInstaller()
        Me.DocuProUpdaterInstaller = New System.ServiceProcess.ServiceInstaller()
        '
        'DocuProUpdaterProcessInstaller
        '
        Me.DocuProUpdaterProcessInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.DocuProUpdaterProcessInstaller.Password = Nothing
        Me.DocuProUpdaterProcessInstaller.Username = Nothing
        '
        'DocuProUpdaterInstaller
        '
        Me.DocuProUpdaterInstaller.Description = "Provides update services for Document Pro, a Ixrolia Technologies records and docum" &
    "ent solution."
        Me.DocuProUpdaterInstaller.DisplayName = "Document Pro Update Service"
        Me.DocuProUpdaterInstaller.ServiceName = "DocuProUpdater"
        Me.DocuProUpdaterInstaller.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.DocuProUpdaterProcessInstaller, Me.DocuProUpdaterInstaller})

    End Sub

    Friend WithEvents DocuProUpdaterProcessInstaller As ServiceProcess.ServiceProcessInstaller
    Friend WithEvents DocuProUpdaterInstaller As ServiceProcess.ServiceInstaller
End Class
