namespace ZalsaLio.ExternalSync.Agresso.Connected_Services.PlanningService {
    // The client and types PlanningV201302.cs names. IntegrationHelper builds the client but calls
    // none of its operations, so the types carry no fields yet.
    public class PlanningV201302Client : System.ServiceModel.ClientBase<PlanningV201302> {
        public PlanningV201302Client(string endpointConfigurationName, string remoteAddress) : base(endpointConfigurationName, remoteAddress) { }
    }

    public class WSCredentials { }
    public class PostbackResult { }
    public class PostbackItem { }
    public class PostbackParameter { }
}
