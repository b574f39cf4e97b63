namespace ZalsaLio.ExternalSync.Agresso.Connected_Services.PlanningService {
    using System.Data;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://services.agresso.com/PlanningService/PlanningV201302", ConfigurationName="Plan" +
        "ningService.PlanningV201302")]
    public interface PlanningV201302 {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/PlanningService/PlanningV201302/IdPostBack", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        PostbackResult IdPostBack(long postbackId, WSCredentials credentials);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/PlanningService/PlanningV201302/IdPostBack", ReplyAction="*")]
        System.Threading.Tasks.Task<PostbackResult> IdPostBackAsync(long postbackId, WSCredentials credentials);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/PlanningService/PlanningV201302/ObjectPostBack", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        PostbackResult ObjectPostBack(PostbackItem[] postbackItems, PostbackParameter[] parameters, WSCredentials credentials);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/PlanningService/PlanningV201302/ObjectPostBack", ReplyAction="*")]
        System.Threading.Tasks.Task<PostbackResult> ObjectPostBackAsync(PostbackItem[] postbackItems, PostbackParameter[] parameters, WSCredentials credentials);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/PlanningService/PlanningV201302/GetSchema", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Data.DataSet GetSchema(string tableName, WSCredentials credentials);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/PlanningService/PlanningV201302/GetSchema", ReplyAction="*")]
        System.Threading.Tasks.Task<System.Data.DataSet> GetSchemaAsync(string tableName, WSCredentials credentials);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/PlanningService/PlanningV201302/PostBack", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        System.Data.DataSet PostBack(System.Data.DataSet dataSet, WSCredentials credentials);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/PlanningService/PlanningV201302/PostBack", ReplyAction="*")]
        System.Threading.Tasks.Task<System.Data.DataSet> PostBackAsync(System.Data.DataSet dataSet, WSCredentials credentials);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/PlanningService/PlanningV201302/About", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        string About();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/PlanningService/PlanningV201302/About", ReplyAction="*")]
        System.Threading.Tasks.Task<string> AboutAsync();
    }
}
