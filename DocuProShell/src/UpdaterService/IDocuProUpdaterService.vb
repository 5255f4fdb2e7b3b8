' Declares the WCF service contract a client uses to ask a separate updater service to copy files
' or byte data, write and set logs, store and read an update path, record a last-update value and
' launch an application. Every operation is request-reply, and each has an Action and ReplyAction
' URI. The service side must declare these identically, or dispatch will not find the operation.
Option Strict On
Option Explicit On


Namespace UpdaterService
    
    ''' <summary>
    ''' ConfigurationName is the name that client endpoint configuration uses to match this
    ''' contract, so changing it breaks endpoint lookup.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="UpdaterService.IDocuProUpdaterService")>  _
    Public Interface IDocuProUpdaterService
        
        ''' <summary>
        ''' Each Boolean result reports the outcome the service returned; a transport failure
        ''' surfaces as an exception instead of False.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDocuProUpdaterService/CopyFile", ReplyAction:="http://tempuri.org/IDocuProUpdaterService/CopyFileResponse")>  _
        Function CopyFile(ByVal sourceFile As String, ByVal targetFile As String, ByVal logFile As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDocuProUpdaterService/WriteLog", ReplyAction:="http://tempuri.org/IDocuProUpdaterService/WriteLogResponse")>  _
        Function WriteLog(ByVal logFile As String, ByVal logEntry As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDocuProUpdaterService/SetLog", ReplyAction:="http://tempuri.org/IDocuProUpdaterService/SetLogResponse")>  _
        Function SetLog(ByVal logFile As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDocuProUpdaterService/WriteUpdatePath", ReplyAction:="http://tempuri.org/IDocuProUpdaterService/WriteUpdatePathResponse")>  _
        Function WriteUpdatePath(ByVal updateSourcePath As String, ByVal applicationFile As String) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDocuProUpdaterService/WriteLastUpdate", ReplyAction:="http://tempuri.org/IDocuProUpdaterService/WriteLastUpdateResponse")>  _
        Function WriteLastUpdate(ByVal applicationPath As String, ByVal lastUpdate As String) As Boolean
        
        ''' <summary>
        ''' SayHello takes no input and returns only a Boolean, so a completed call shows that the
        ''' service answered.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDocuProUpdaterService/SayHello", ReplyAction:="http://tempuri.org/IDocuProUpdaterService/SayHelloResponse")>  _
        Function SayHello() As Boolean
        
        ''' <summary>
        ''' GetUpdatePath is the only operation that returns a String instead of a Boolean.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDocuProUpdaterService/GetUpdatePath", ReplyAction:="http://tempuri.org/IDocuProUpdaterService/GetUpdatePathResponse")>  _
        Function GetUpdatePath(ByVal applicationPath As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDocuProUpdaterService/LaunchApplication", ReplyAction:="http://tempuri.org/IDocuProUpdaterService/LaunchApplicationResponse")>  _
        Function LaunchApplication(ByVal applicationPath As String) As Boolean
        
        ''' <summary>
        ''' ByRef makes sourceData an in/out parameter, so WCF carries the whole array in both the
        ''' request and the reply.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IDocuProUpdaterService/CopyStream", ReplyAction:="http://tempuri.org/IDocuProUpdaterService/CopyStreamResponse")>  _
        Function CopyStream(ByRef sourceData() As Byte, ByVal targetFile As String, ByVal logFile As String) As Boolean
    End Interface
    
End Namespace
