' Declares the SOAP contract of the remote QA web service and the client proxy that calls it. The
' interface lists each remote operation together with the SOAP action it is sent under.
' QAServiceSoapClient implements that interface by passing every call straight to the channel held
' by its WCF ClientBase. That channel serializes the arguments with XmlSerializer, sends the
' request and deserializes the reply. No state is kept here beyond that channel; the address
' called depends on which constructor is used, and the parameterless one reads the endpoint from
' application configuration.
Option Strict On
Option Explicit On


Namespace QAService
    
    ''' <summary>
    ''' ConfigurationName ties this contract to client endpoint entries in application configuration
    ''' whose contract is QAService.QAServiceSoap; renaming it without changing the configuration
    ''' leaves the configuration-reading constructors unable to find an endpoint. The Namespace
    ''' value is part of every SOAP action and message element, so it has to match the service side
    ''' exactly.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute([Namespace]:="http://www.lantelin.com/", ConfigurationName:="QAService.QAServiceSoap")>  _
    Public Interface QAServiceSoap
        
        ''' <summary>
        ''' Each operation is sent under its own Action header, and ReplyAction "*" accepts a reply
        ''' carrying any action. XmlSerializerFormat makes parameters and results go through
        ''' XmlSerializer instead of the DataContract serializer, and SupportFaults makes faults use
        ''' the XmlSerializer as well.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.lantelin.com/ServiceCheck", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function ServiceCheck() As String
        
        ''' <summary>
        ''' DataSet parameters travel as XML through the DataSet's own XML serialization, schema
        ''' included, so the tables and columns arrive as the local query produced them; the Boolean
        ''' reply is what clsUpload uses to decide whether to mark rows as uploaded.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.lantelin.com/UploadPrivileges", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function UploadPrivileges(ByVal ds As System.Data.DataSet) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.lantelin.com/UploadPrivilegesDebug", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function UploadPrivilegesDebug(ByVal strPrivName As String) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.lantelin.com/UploadUsers", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function UploadUsers(ByVal ds As System.Data.DataSet) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.lantelin.com/UploadEmails", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function UploadEmails(ByVal ds As System.Data.DataSet) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.lantelin.com/UploadTraces", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function UploadTraces(ByVal ds As System.Data.DataSet) As Boolean
        
        ''' <summary>
        ''' UploadParts and UploadChars reply with a String rather than a Boolean; clsUpload treats
        ''' a reply whose first four characters are true as success, so that reply text format is
        ''' part of how the two sides agree.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.lantelin.com/UploadParts", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function UploadParts(ByVal ds As System.Data.DataSet) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.lantelin.com/UploadChars", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function UploadChars(ByVal ds As System.Data.DataSet) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.lantelin.com/UploadData", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function UploadData(ByVal ds As System.Data.DataSet) As Boolean
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.lantelin.com/UpdateCustomers", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function UpdateCustomers(ByVal custDS As System.Data.DataSet) As System.Data.DataSet
        
        ''' <summary>
        ''' SystemCheck, getPartNames and getCharNames return a raw XmlElement, leaving the caller
        ''' to read the XML itself instead of receiving typed objects.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.lantelin.com/SystemCheck", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function SystemCheck() As System.Xml.XmlElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.lantelin.com/getPartNames", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function getPartNames() As System.Xml.XmlElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.lantelin.com/getCharNames", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function getCharNames(ByVal lPartID As Integer) As System.Xml.XmlElement
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.lantelin.com/getUser", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function getUser(ByVal lUserID As Integer) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.lantelin.com/HelloWorld", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function HelloWorld() As String
        
        ''' <summary>
        ''' The reply type is Long while both arguments are Integer, so a product such as 100000
        ''' times 100000, which is 10000000000 and beyond the Integer range, still fits in the
        ''' declared result.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.lantelin.com/Multiply", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function Multiply(ByVal a As Integer, ByVal b As Integer) As Long
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.lantelin.com/StringLength", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function StringLength(ByVal strXML As String) As Long
        
        ''' <summary>
        ''' DoChart and SPC exchange plain strings, so any structure inside strXML or the reply is
        ''' agreed between caller and service rather than enforced by this contract.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.lantelin.com/DoChart", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function DoChart(ByVal lCharID As Integer) As String
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.lantelin.com/SPC", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function SPC(ByVal strXML As String) As String
    End Interface
    
    ''' <summary>
    ''' DebuggerStepThrough keeps the debugger from stopping inside these one-line forwarding
    ''' methods. ClientBase creates the channel when Channel is first used and opens it on the first
    ''' call, so constructing a client sends no request by itself.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class QAServiceSoapClient
        Inherits System.ServiceModel.ClientBase(Of QATaskManager.QAService.QAServiceSoap)
        Implements QATaskManager.QAService.QAServiceSoap
        
        ''' <summary>
        ''' Uses the single client endpoint configured for this contract; WCF throws if none exists,
        ''' or if several match and none is chosen by name.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Selects the endpoint entry in configuration by its name attribute.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Takes binding and behaviours from the named configuration entry but sends to the given
        ''' address string instead of the configured one.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration at all: binding and address are both supplied in code, which
        ''' suits endpoints chosen at run time.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Each method from here on is a single forward to the channel, so any communication
        ''' failure or SOAP fault reaches the caller as an exception; the clsUpload routines catch
        ''' these through their On Error handlers.
        ''' </summary>
        Public Function ServiceCheck() As String Implements QATaskManager.QAService.QAServiceSoap.ServiceCheck
            Return MyBase.Channel.ServiceCheck
        End Function
        
        Public Function UploadPrivileges(ByVal ds As System.Data.DataSet) As Boolean Implements QATaskManager.QAService.QAServiceSoap.UploadPrivileges
            Return MyBase.Channel.UploadPrivileges(ds)
        End Function
        
        Public Function UploadPrivilegesDebug(ByVal strPrivName As String) As String Implements QATaskManager.QAService.QAServiceSoap.UploadPrivilegesDebug
            Return MyBase.Channel.UploadPrivilegesDebug(strPrivName)
        End Function
        
        Public Function UploadUsers(ByVal ds As System.Data.DataSet) As Boolean Implements QATaskManager.QAService.QAServiceSoap.UploadUsers
            Return MyBase.Channel.UploadUsers(ds)
        End Function
        
        Public Function UploadEmails(ByVal ds As System.Data.DataSet) As Boolean Implements QATaskManager.QAService.QAServiceSoap.UploadEmails
            Return MyBase.Channel.UploadEmails(ds)
        End Function
        
        Public Function UploadTraces(ByVal ds As System.Data.DataSet) As Boolean Implements QATaskManager.QAService.QAServiceSoap.UploadTraces
            Return MyBase.Channel.UploadTraces(ds)
        End Function
        
        Public Function UploadParts(ByVal ds As System.Data.DataSet) As String Implements QATaskManager.QAService.QAServiceSoap.UploadParts
            Return MyBase.Channel.UploadParts(ds)
        End Function
        
        Public Function UploadChars(ByVal ds As System.Data.DataSet) As String Implements QATaskManager.QAService.QAServiceSoap.UploadChars
            Return MyBase.Channel.UploadChars(ds)
        End Function
        
        Public Function UploadData(ByVal ds As System.Data.DataSet) As Boolean Implements QATaskManager.QAService.QAServiceSoap.UploadData
            Return MyBase.Channel.UploadData(ds)
        End Function
        
        Public Function UpdateCustomers(ByVal custDS As System.Data.DataSet) As System.Data.DataSet Implements QATaskManager.QAService.QAServiceSoap.UpdateCustomers
            Return MyBase.Channel.UpdateCustomers(custDS)
        End Function
        
        Public Function SystemCheck() As System.Xml.XmlElement Implements QATaskManager.QAService.QAServiceSoap.SystemCheck
            Return MyBase.Channel.SystemCheck
        End Function
        
        Public Function getPartNames() As System.Xml.XmlElement Implements QATaskManager.QAService.QAServiceSoap.getPartNames
            Return MyBase.Channel.getPartNames
        End Function
        
        Public Function getCharNames(ByVal lPartID As Integer) As System.Xml.XmlElement Implements QATaskManager.QAService.QAServiceSoap.getCharNames
            Return MyBase.Channel.getCharNames(lPartID)
        End Function
        
        Public Function getUser(ByVal lUserID As Integer) As String Implements QATaskManager.QAService.QAServiceSoap.getUser
            Return MyBase.Channel.getUser(lUserID)
        End Function
        
        Public Function HelloWorld() As String Implements QATaskManager.QAService.QAServiceSoap.HelloWorld
            Return MyBase.Channel.HelloWorld
        End Function
        
        Public Function Multiply(ByVal a As Integer, ByVal b As Integer) As Long Implements QATaskManager.QAService.QAServiceSoap.Multiply
            Return MyBase.Channel.Multiply(a, b)
        End Function
        
        Public Function StringLength(ByVal strXML As String) As Long Implements QATaskManager.QAService.QAServiceSoap.StringLength
            Return MyBase.Channel.StringLength(strXML)
        End Function
        
        Public Function DoChart(ByVal lCharID As Integer) As String Implements QATaskManager.QAService.QAServiceSoap.DoChart
            Return MyBase.Channel.DoChart(lCharID)
        End Function
        
        Public Function SPC(ByVal strXML As String) As String Implements QATaskManager.QAService.QAServiceSoap.SPC
            Return MyBase.Channel.SPC(strXML)
        End Function
    End Class
End Namespace
