' WCF client message contracts and a proxy for a validation service with two operations,
' ValidateLaptop and HelloWorld. Each request and response class wraps its members in an element
' named after the operation, and the body members are serialized in their Order value.
' InitialSyncValidationClient derives from ClientBase, so its channel comes from the endpoint
' configuration or from an explicit binding and address. Its convenience overloads pack plain
' arguments into a request object, call the contract through the interface and unpack the
' response. For ValidateLaptop, sessionOK and errors come back through ByRef arguments, and the
' DataSet is the function result.
Imports System
Imports System.Data
Imports System.Diagnostics
Imports System.Xml.Serialization
Imports System.ServiceModel

''' <summary>
''' Request message for ValidateLaptop; the six fields travel as child elements of a ValidateLaptop
''' wrapper in the order 0 to 5.
''' </summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"), _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
 Global.System.ServiceModel.MessageContractAttribute(WrapperName:="ValidateLaptop", WrapperNamespace:="http://tempuri.org/", IsWrapped:=True)> _
Public Class ValidateLaptopRequest

    ''' <summary>
    ''' Under XmlSerializer, IsNullable lets a Nothing string be sent as an element marked nil
    ''' instead of being left out.
    ''' </summary>
    <Global.System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0), _
     Global.System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public user As String

    <Global.System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1), _
     Global.System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public envVariables As String

    <Global.System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2), _
     Global.System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public validationKey As String

    <Global.System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=3), _
     Global.System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public sessionID As String

    ''' <summary>
    ''' A Boolean cannot be Nothing, so it has no nullable setting and defaults to False.
    ''' </summary>
    <Global.System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=4)> _
    Public sessionOK As Boolean

    <Global.System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=5), _
     Global.System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public errors As String

    ''' <summary>
    ''' Leaves every string field Nothing and sessionOK False.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Copies each argument into the field of the same name.
    ''' </summary>
    Public Sub New(ByVal user As String, ByVal envVariables As String, ByVal validationKey As String, ByVal sessionID As String, ByVal sessionOK As Boolean, ByVal errors As String)
        MyBase.New()
        Me.user = user
        Me.envVariables = envVariables
        Me.validationKey = validationKey
        Me.sessionID = sessionID
        Me.sessionOK = sessionOK
        Me.errors = errors
    End Sub

End Class

''' <summary>
''' Reply to ValidateLaptop carrying the result DataSet together with sessionOK and errors, which
''' the convenience overload copies back to its caller.
''' </summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"), _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
 Global.System.ServiceModel.MessageContractAttribute(WrapperName:="ValidateLaptopResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=True)> _
Public Class ValidateLaptopResponse

    <Global.System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0), _
     Global.System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public ValidateLaptopResult As Global.System.Data.DataSet

    <Global.System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=1)> _
    Public sessionOK As Boolean

    <Global.System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=2), _
     Global.System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public errors As String

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ValidateLaptopResult As Global.System.Data.DataSet, ByVal sessionOK As Boolean, ByVal errors As String)
        MyBase.New()
        Me.ValidateLaptopResult = ValidateLaptopResult
        Me.sessionOK = sessionOK
        Me.errors = errors
    End Sub

End Class

''' <summary>
''' Request for HelloWorld, carrying only the user string.
''' </summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"), _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
 Global.System.ServiceModel.MessageContractAttribute(WrapperName:="HelloWorld", WrapperNamespace:="http://tempuri.org/", IsWrapped:=True)> _
Public Class HelloWorldRequest

    <Global.System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0), _
     Global.System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public user As String

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal user As String)
        MyBase.New()
        Me.user = user
    End Sub

End Class

''' <summary>
''' Reply holding the HelloWorld result string.
''' </summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"), _
 Global.System.Diagnostics.DebuggerStepThroughAttribute(), _
 Global.System.ServiceModel.MessageContractAttribute(WrapperName:="HelloWorldResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=True)> _
Public Class HelloWorldResponse

    <Global.System.ServiceModel.MessageBodyMemberAttribute(Namespace:="http://tempuri.org/", Order:=0), _
     Global.System.Xml.Serialization.XmlElementAttribute(IsNullable:=True)> _
    Public HelloWorldResult As String

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal HelloWorldResult As String)
        MyBase.New()
        Me.HelloWorldResult = HelloWorldResult
    End Sub

End Class


''' <summary>
''' Typed proxy for IInitialSyncValidation. ClientBase opens the channel on the first call and
''' releases it through Close or Abort.
''' </summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"), _
 Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
Public Class InitialSyncValidationClient
    Inherits Global.System.ServiceModel.ClientBase(Of Global.LANSALOR.SynchronizationClient.Startup.IInitialSyncValidation)
    Implements Global.LANSALOR.SynchronizationClient.Startup.IInitialSyncValidation

    ''' <summary>
    ''' Uses the endpoint configured for this contract in the application configuration; ClientBase
    ''' throws if none or several match.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub

    ''' <summary>
    ''' The remoteAddress string overrides the address from the named endpoint configuration.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As Global.System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub

    ''' <summary>
    ''' Needs no configuration file, because the binding and the address are supplied directly.
    ''' </summary>
    Public Sub New(ByVal binding As Global.System.ServiceModel.Channels.Binding, ByVal remoteAddress As Global.System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub

    ''' <summary>
    ''' Forwards the message contract straight to the channel; the overload below builds this
    ''' request from plain arguments.
    ''' </summary>
    Public Function ValidateLaptop(ByVal request As Global.LANSALOR.SynchronizationClient.Startup.ValidateLaptopRequest) As Global.LANSALOR.SynchronizationClient.Startup.ValidateLaptopResponse Implements Global.LANSALOR.SynchronizationClient.Startup.IInitialSyncValidation.ValidateLaptop
        Return MyBase.Channel.ValidateLaptop(request)
    End Function

    ''' <summary>
    ''' Example: a call with sessionOK False and errors Nothing sends those values. On return both
    ''' variables hold what the response carried, and the DataSet is returned. If the call throws,
    ''' the ByRef arguments keep their old values.
    ''' </summary>
    Public Function ValidateLaptop(ByVal user As String, ByVal envVariables As String, ByVal validationKey As String, ByVal sessionID As String, ByRef sessionOK As Boolean, ByRef errors As String) As Global.System.Data.DataSet
        Dim inValue As Global.LANSALOR.SynchronizationClient.Startup.ValidateLaptopRequest = New Global.LANSALOR.SynchronizationClient.Startup.ValidateLaptopRequest()
        inValue.user = user
        inValue.envVariables = envVariables
        inValue.validationKey = validationKey
        inValue.sessionID = sessionID
        inValue.sessionOK = sessionOK
        inValue.errors = errors
        ' The cast routes the call through the interface implementation above rather than this
        ' overload of the same name.
        Dim retVal As Global.LANSALOR.SynchronizationClient.Startup.ValidateLaptopResponse = CType(Me, Global.LANSALOR.SynchronizationClient.Startup.IInitialSyncValidation).ValidateLaptop(inValue)
        sessionOK = retVal.sessionOK
        errors = retVal.errors
        Return retVal.ValidateLaptopResult
    End Function

    ''' <summary>
    ''' Implements HelloWorld under a different public name so that the string-based HelloWorld
    ''' below can keep that name.
    ''' </summary>
    Public Function IInitialSyncValidation_HelloWorld(ByVal request As Global.LANSALOR.SynchronizationClient.Startup.HelloWorldRequest) As Global.LANSALOR.SynchronizationClient.Startup.HelloWorldResponse Implements Global.LANSALOR.SynchronizationClient.Startup.IInitialSyncValidation.HelloWorld
        Return MyBase.Channel.HelloWorld(request)
    End Function

    ''' <summary>
    ''' Wraps the user string in a request and returns only the result string from the reply.
    ''' </summary>
    Public Function HelloWorld(ByVal user As String) As String
        Dim inValue As Global.LANSALOR.SynchronizationClient.Startup.HelloWorldRequest = New Global.LANSALOR.SynchronizationClient.Startup.HelloWorldRequest()
        inValue.user = user
        Dim retVal As Global.LANSALOR.SynchronizationClient.Startup.HelloWorldResponse = CType(Me, Global.LANSALOR.SynchronizationClient.Startup.IInitialSyncValidation).HelloWorld(inValue)
        Return retVal.HelloWorldResult
    End Function

End Class
