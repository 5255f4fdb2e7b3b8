Imports System.ServiceProcess

Imports System.ServiceModel
Imports System.Configuration
Imports System.Net.NetworkInformation
Imports System.Linq
Imports System.Net

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class ServiceMain
    Inherits System.ServiceProcess.ServiceBase

    Protected Friend Shared MyServiceHost As ServiceHost = Nothing

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Try

            ' A host left over from an earlier start is closed first, so only one host listens for
            ' this service.
            If Not MyServiceHost Is Nothing Then
                MyServiceHost.Close()
            End If

            Dim ServiceHostAddress As String = _validateHostAddress("net.tcp://localhost:8758") + "/DocuProUpdaterService"

            Dim configFile = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "DocuProShell.exe"))

            ' The client reads its address from this key. The key must already exist in
            ' DocuProShell.exe.config, or this line throws and the host is never opened.
            configFile.AppSettings.Settings("ServiceAddress").Value = ServiceHostAddress
            configFile.Save()

            ' Instantiate new ServiceHost 
            MyServiceHost = New ServiceHost(GetType(WcfDocuProUpdater.DocuProUpdaterService), New System.Uri(ServiceHostAddress))

            ' Open the ServiceHost to start listening for messages.
            MyServiceHost.Open()

        Catch ex As Exception

            Using outfile As New System.IO.StreamWriter(System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "myLog.txt"), False)
                outfile.WriteLine(ex.Message)
            End Using
            ' Thrown on, so the service manager reports that the service failed to start.
            Throw

        End Try
    End Sub

    Protected Overrides Sub OnStop()
        ' Clearing the shared host lets the next OnStart begin without a stale instance.
        If Not MyServiceHost Is Nothing Then
            MyServiceHost.Close()
            MyServiceHost = Nothing
        End If
    End Sub

    Private Function _validateHostAddress(hostAddress As String) As String
        Dim outHostAddress As String = hostAddress
        Try
            Dim addressAry As String() = hostAddress.Split(":")
            Dim intPort As Integer

            If addressAry.Count > 2 AndAlso IsNumeric(addressAry(2)) Then
                intPort = addressAry(2)
            Else
                intPort = 8758
            End If

            Dim blnFound As Boolean = False
            ' Tries one port after another, upward from the starting port, until one has no active
            ' listener.
            Do While blnFound = False
                If IsTCPPortAvailable(intPort) Then
                    blnFound = True
                Else
                    intPort += 1
                End If
            Loop

            outHostAddress = String.Format("{0}:{1}:{2}", addressAry(0), addressAry(1), intPort)

        Catch ex As Exception

        End Try
        ' If anything above throws, the address comes back unchanged.
        Return outHostAddress

    End Function

    Public Shared Function IsTCPPortAvailable(ByVal portToCheck As Integer) As Boolean

        Dim properties As IPGlobalProperties = IPGlobalProperties.GetIPGlobalProperties()

        'Evaluate current system tcp listeners.
        Dim endPoints As IPEndPoint() = properties.GetActiveTcpListeners()

        Dim blnUsed As Boolean
        ' Only listening sockets are counted. A port used only by outgoing connections reads as
        ' available.
        If endPoints.Any(Function(endPoint) endPoint.Port = portToCheck) Then
            blnUsed = True
        End If

        Return Not blnUsed
    End Function

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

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

    ''' <summary>
    ''' The main entry point for the process
    ''' </summary>
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New ServiceMain}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        Me.ServiceName = "Service1"

    End Sub

End Class
