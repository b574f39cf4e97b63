namespace ZalsaLio.ExternalSync.Agresso.Connected_Services.ImportService {
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://services.agresso.com/ImportService/ImportV200606", ConfigurationName="ImportSer" +
        "vice.ImportV200606")]
    public interface ImportV200606 {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/ImportService/ImportV200606/GetServerProcesses", ReplyAction="*")]
        GetServerProcessesResponse GetServerProcesses(GetServerProcessesRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/ImportService/ImportV200606/GetServerProcesses", ReplyAction="*")]
        System.Threading.Tasks.Task<GetServerProcessesResponse> GetServerProcessesAsync(GetServerProcessesRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/ImportService/ImportV200606/ExecuteServerProcessSynchr" +
            "onously", ReplyAction="*")]
        ExecuteServerProcessSynchronouslyResponse ExecuteServerProcessSynchronously(ExecuteServerProcessSynchronouslyRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/ImportService/ImportV200606/ExecuteServerProcessSynchr" +
            "onously", ReplyAction="*")]
        System.Threading.Tasks.Task<ExecuteServerProcessSynchronouslyResponse> ExecuteServerProcessSynchronouslyAsync(ExecuteServerProcessSynchronouslyRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/ImportService/ImportV200606/ExecuteServerProcessAsync" +
            "hronously", ReplyAction="*")]
        ExecuteServerProcessAsynchronouslyResponse ExecuteServerProcessAsynchronously(ExecuteServerProcessAsynchronouslyRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/ImportService/ImportV200606/ExecuteServerProcessAsync" +
            "hronously", ReplyAction="*")]
        System.Threading.Tasks.Task<ExecuteServerProcessAsynchronouslyResponse> ExecuteServerProcessAsynchronouslyAsync(ExecuteServerProcessAsynchronouslyRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/ImportService/ImportV200606/PollStatus", ReplyAction="*" +
            "")]
        PollStatusResponse PollStatus(PollStatusRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/ImportService/ImportV200606/PollStatus", ReplyAction="*" +
            "")]
        System.Threading.Tasks.Task<PollStatusResponse> PollStatusAsync(PollStatusRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/ImportService/ImportV200606/GetResult", ReplyAction="*")]
        GetResultResponse GetResult(GetResultRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/ImportService/ImportV200606/GetResult", ReplyAction="*")]
        System.Threading.Tasks.Task<GetResultResponse> GetResultAsync(GetResultRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/ImportService/ImportV200606/About", ReplyAction="*")]
        AboutResponse About(AboutRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/ImportService/ImportV200606/About", ReplyAction="*")]
        System.Threading.Tasks.Task<AboutResponse> AboutAsync(AboutRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/ImportService/ImportV200606/addShoppingCart", ReplyAction="*")]
        addShoppingCartResponse addShoppingCart(addShoppingCartRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://services.agresso.com/ImportService/ImportV200606/addShoppingCart", ReplyAction="*")]
        System.Threading.Tasks.Task<addShoppingCartResponse> addShoppingCartAsync(addShoppingCartRequest request);
    }
}
