' A WCF client proxy for the updater service: each operation passes its arguments unchanged to the
' channel that ClientBase opens and returns the service's reply. The constructors choose the
' endpoint in one of two ways. Most take a named configuration entry, optionally overriding its
' address, and one takes an explicit binding and address. The parameterless constructor relies on
' the endpoint configured for the contract. Calls are synchronous. A communication failure
' surfaces as an exception from the channel, not as a False result.
Option Strict On
Option Explicit On


Namespace UpdaterService

    ''' <summary>
    ''' The debugger steps over these members, and the GeneratedCode attribute marks the proxy as
    ''' tool-produced.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class DocuProUpdaterServiceClient
        Inherits System.ServiceModel.ClientBase(Of UpdaterService.IDocuProUpdaterService)
        Implements UpdaterService.IDocuProUpdaterService
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' The string address replaces the configured address but keeps that entry's binding.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' This needs no configuration entry at all, because the caller supplies both the binding
        ''' and the address.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        Public Function CopyFile(ByVal sourceFile As String, ByVal targetFile As String, ByVal logFile As String) As Boolean Implements UpdaterService.IDocuProUpdaterService.CopyFile
            Return MyBase.Channel.CopyFile(sourceFile, targetFile, logFile)
        End Function
        
        Public Function WriteLog(ByVal logFile As String, ByVal logEntry As String) As Boolean Implements UpdaterService.IDocuProUpdaterService.WriteLog
            Return MyBase.Channel.WriteLog(logFile, logEntry)
        End Function
        
        Public Function SetLog(ByVal logFile As String) As Boolean Implements UpdaterService.IDocuProUpdaterService.SetLog
            Return MyBase.Channel.SetLog(logFile)
        End Function
        
        Public Function WriteUpdatePath(ByVal updateSourcePath As String, ByVal applicationFile As String) As Boolean Implements UpdaterService.IDocuProUpdaterService.WriteUpdatePath
            Return MyBase.Channel.WriteUpdatePath(updateSourcePath, applicationFile)
        End Function
        
        Public Function WriteLastUpdate(ByVal applicationPath As String, ByVal lastUpdate As String) As Boolean Implements UpdaterService.IDocuProUpdaterService.WriteLastUpdate
            Return MyBase.Channel.WriteLastUpdate(applicationPath, lastUpdate)
        End Function
        
        ''' <summary>
        ''' SayHello takes no arguments, so a call exercises only the connection; an unreachable
        ''' service throws.
        ''' </summary>
        Public Function SayHello() As Boolean Implements UpdaterService.IDocuProUpdaterService.SayHello
            Return MyBase.Channel.SayHello
        End Function
        
        Public Function GetUpdatePath(ByVal applicationPath As String) As String Implements UpdaterService.IDocuProUpdaterService.GetUpdatePath
            Return MyBase.Channel.GetUpdatePath(applicationPath)
        End Function
        
        Public Function LaunchApplication(ByVal applicationPath As String) As Boolean Implements UpdaterService.IDocuProUpdaterService.LaunchApplication
            Return MyBase.Channel.LaunchApplication(applicationPath)
        End Function
        
        ''' <summary>
        ''' The whole byte array travels in one message, so it must fit the binding's size limits.
        ''' Being ByRef, it also returns in the reply.
        ''' </summary>
        Public Function CopyStream(ByRef sourceData() As Byte, ByVal targetFile As String, ByVal logFile As String) As Boolean Implements UpdaterService.IDocuProUpdaterService.CopyStream
            Return MyBase.Channel.CopyStream(sourceData, targetFile, logFile)
        End Function
    End Class
End Namespace
