namespace ZalsaLio.ExternalSync.Agresso.Connected_Services.ImportService {
    // The client and message types ImportV200606.cs names. IntegrationHelper builds the client but
    // calls none of its operations, so the messages carry no fields yet.
    public class ImportV200606Client : System.ServiceModel.ClientBase<ImportV200606> {
        public ImportV200606Client(string endpointConfigurationName, string remoteAddress) : base(endpointConfigurationName, remoteAddress) { }
    }

    public class GetServerProcessesRequest { }
    public class GetServerProcessesResponse { }
    public class ExecuteServerProcessSynchronouslyRequest { }
    public class ExecuteServerProcessSynchronouslyResponse { }
    public class ExecuteServerProcessAsynchronouslyRequest { }
    public class ExecuteServerProcessAsynchronouslyResponse { }
    public class PollStatusRequest { }
    public class PollStatusResponse { }
    public class GetResultRequest { }
    public class GetResultResponse { }
    public class AboutRequest { }
    public class AboutResponse { }
    public class addShoppingCartRequest { }
    public class addShoppingCartResponse { }
}
