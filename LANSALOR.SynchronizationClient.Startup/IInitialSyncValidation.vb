' Defines a WCF service contract with two operations, each taking one request message and
' returning one response message serialized by XmlSerializer; calls are dispatched by their SOAP
' Action and replies are matched by ReplyAction.
Imports System.ServiceModel.Channels

Imports LANSALOR.SynchronizationClient.GZipEncoder
Imports System.ServiceModel

''' <summary>
''' Endpoint configuration must refer to this contract by the ConfigurationName value.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),
 System.ServiceModel.ServiceContractAttribute(ConfigurationName:="IInitialSyncValidation")>
Public Interface IInitialSyncValidation
    <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IInitialSyncValidation/ValidateLaptop", ReplyAction:="http://tempuri.org/IInitialSyncValidation/ValidateLaptopResponse"),
     System.ServiceModel.XmlSerializerFormatAttribute()>
    Function ValidateLaptop(ByVal request As ValidateLaptopRequest) As ValidateLaptopResponse

    ''' <summary>
    ''' Shares this contract with ValidateLaptop, so one client channel can call either operation.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(
        Action:="http://tempuri.org/IInitialSyncValidation/HelloWorld",
        ReplyAction:="http://tempuri.org/IInitialSyncValidation/HelloWorldResponse"),
    System.ServiceModel.XmlSerializerFormatAttribute()>
    Function HelloWorld(ByVal request As HelloWorldRequest) As HelloWorldResponse

End Interface
