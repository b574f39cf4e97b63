' Service contract for a SOAP codeunit whose operations post sales invoice, project journal line,
' project and purchase invoice data, plus a single-instance query. Each operation appears twice,
' synchronous and Task-returning. WCF pairs the two through their shared Action, so a proxy can
' call either and the message on the wire is the same. Every request and result is a wrapper type
' in ZalsaLio.Integration.DynamicsNav. ConfigurationName ties the contract to a client endpoint
' entry of that name in configuration.
Namespace DynamicsNav
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
 System.ServiceModel.ServiceContractAttribute(Namespace:="urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav", ConfigurationName:="DynamicsNav.WS_ImportXMLToNav_Port")>  _
Public Interface WS_ImportXMLToNav_Port
    
    ''' <summary>
    ''' ReplyAction "*" makes WCF accept a response whatever action header it carries; every
    ''' operation in this contract uses the same setting.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav:get_IsSingleInstance", ReplyAction:="*")>  _
    Function get_IsSingleInstance(ByVal request As Global.ZalsaLio.Integration.DynamicsNav.get_IsSingleInstance) As Global.ZalsaLio.Integration.DynamicsNav.get_IsSingleInstance_Result
    
    ''' <summary>
    ''' Returns a Task that completes with the same result wrapper as the synchronous call; the
    ''' identical Action string is what lets WCF treat both methods as one operation.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav:get_IsSingleInstance", ReplyAction:="*")>  _
    Function get_IsSingleInstanceAsync(ByVal request As Global.ZalsaLio.Integration.DynamicsNav.get_IsSingleInstance) As System.Threading.Tasks.Task(Of Global.ZalsaLio.Integration.DynamicsNav.get_IsSingleInstance_Result)
    
    ''' <summary>
    ''' The request object carries all input and the call blocks until the reply arrives or the
    ''' binding's send timeout expires; a SOAP fault surfaces as an exception here.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav:PostSalesInvoiceXml", ReplyAction:="*")>  _
    Function PostSalesInvoiceXml(ByVal request As Global.ZalsaLio.Integration.DynamicsNav.PostSalesInvoiceXml) As Global.ZalsaLio.Integration.DynamicsNav.PostSalesInvoiceXml_Result
    
    ''' <summary>
    ''' Awaiting this Task raises the same faults and timeouts as the blocking form.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav:PostSalesInvoiceXml", ReplyAction:="*")>  _
    Function PostSalesInvoiceXmlAsync(ByVal request As Global.ZalsaLio.Integration.DynamicsNav.PostSalesInvoiceXml) As System.Threading.Tasks.Task(Of Global.ZalsaLio.Integration.DynamicsNav.PostSalesInvoiceXml_Result)
    
    ''' <summary>
    ''' Follows the same pattern: one request wrapper in, one result wrapper out, with the Action
    ''' naming the codeunit operation.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav:PostProjectJournalLineXml", ReplyAction:="*")>  _
    Function PostProjectJournalLineXml(ByVal request As Global.ZalsaLio.Integration.DynamicsNav.PostProjectJournalLineXml) As Global.ZalsaLio.Integration.DynamicsNav.PostProjectJournalLineXml_Result
    
    <System.ServiceModel.OperationContractAttribute(Action:="urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav:PostProjectJournalLineXml", ReplyAction:="*")>  _
    Function PostProjectJournalLineXmlAsync(ByVal request As Global.ZalsaLio.Integration.DynamicsNav.PostProjectJournalLineXml) As System.Threading.Tasks.Task(Of Global.ZalsaLio.Integration.DynamicsNav.PostProjectJournalLineXml_Result)
    
    ''' <summary>
    ''' The Action string must match the operation name exposed by the codeunit, or the service
    ''' rejects the call.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav:PostProjectXml", ReplyAction:="*")>  _
    Function PostProjectXml(ByVal request As Global.ZalsaLio.Integration.DynamicsNav.PostProjectXml) As Global.ZalsaLio.Integration.DynamicsNav.PostProjectXml_Result
    
    <System.ServiceModel.OperationContractAttribute(Action:="urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav:PostProjectXml", ReplyAction:="*")>  _
    Function PostProjectXmlAsync(ByVal request As Global.ZalsaLio.Integration.DynamicsNav.PostProjectXml) As System.Threading.Tasks.Task(Of Global.ZalsaLio.Integration.DynamicsNav.PostProjectXml_Result)
    
    ''' <summary>
    ''' Changing a request or result type here also changes what the Async twin below must return,
    ''' since both share one operation.
    ''' </summary>
    <System.ServiceModel.OperationContractAttribute(Action:="urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav:PostPurchaseInvoiceXml", ReplyAction:="*")>  _
    Function PostPurchaseInvoiceXml(ByVal request As Global.ZalsaLio.Integration.DynamicsNav.PostPurchaseInvoiceXml) As Global.ZalsaLio.Integration.DynamicsNav.PostPurchaseInvoiceXml_Result
    
    <System.ServiceModel.OperationContractAttribute(Action:="urn:microsoft-dynamics-schemas/codeunit/WS_ImportXMLToNav:PostPurchaseInvoiceXml", ReplyAction:="*")>  _
    Function PostPurchaseInvoiceXmlAsync(ByVal request As Global.ZalsaLio.Integration.DynamicsNav.PostPurchaseInvoiceXml) As System.Threading.Tasks.Task(Of Global.ZalsaLio.Integration.DynamicsNav.PostPurchaseInvoiceXml_Result)
    
End Interface
End Namespace
