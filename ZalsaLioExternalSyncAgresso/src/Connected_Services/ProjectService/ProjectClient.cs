namespace ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService {


    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class ProjectClient : System.ServiceModel.ClientBase<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project>, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project {
        
        public ProjectClient() {
        }
        
        public ProjectClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public ProjectClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public ProjectClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public ProjectClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.GetProject(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectRequest request) {
            return base.Channel.GetProject(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectObject GetProject(string company, string project, bool mainRecordOnly, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectRequestBody();
            inValue.Body.company = company;
            inValue.Body.project = project;
            inValue.Body.mainRecordOnly = mainRecordOnly;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).GetProject(inValue);
            return retVal.Body.GetProjectResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.GetProjectAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectRequest request) {
            return base.Channel.GetProjectAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectResponse> GetProjectAsync(string company, string project, bool mainRecordOnly, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectRequestBody();
            inValue.Body.company = company;
            inValue.Body.project = project;
            inValue.Body.mainRecordOnly = mainRecordOnly;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).GetProjectAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectsResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.GetProjects(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectsRequest request) {
            return base.Channel.GetProjects(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectObject[] GetProjects(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectUnitType filter, bool mainRecordOnly, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectsRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectsRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectsRequestBody();
            inValue.Body.filter = filter;
            inValue.Body.mainRecordOnly = mainRecordOnly;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectsResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).GetProjects(inValue);
            return retVal.Body.GetProjectsResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectsResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.GetProjectsAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectsRequest request) {
            return base.Channel.GetProjectsAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectsResponse> GetProjectsAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectUnitType filter, bool mainRecordOnly, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectsRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectsRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectsRequestBody();
            inValue.Body.filter = filter;
            inValue.Body.mainRecordOnly = mainRecordOnly;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).GetProjectsAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectAndIncludeNewOnWorkflowResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.GetProjectAndIncludeNewOnWorkflow(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectAndIncludeNewOnWorkflowRequest request) {
            return base.Channel.GetProjectAndIncludeNewOnWorkflow(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse GetProjectAndIncludeNewOnWorkflow(string company, string project, bool mainRecordOnly, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectAndIncludeNewOnWorkflowRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectAndIncludeNewOnWorkflowRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectAndIncludeNewOnWorkflowRequestBody();
            inValue.Body.company = company;
            inValue.Body.project = project;
            inValue.Body.mainRecordOnly = mainRecordOnly;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectAndIncludeNewOnWorkflowResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).GetProjectAndIncludeNewOnWorkflow(inValue);
            return retVal.Body.GetProjectAndIncludeNewOnWorkflowResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectAndIncludeNewOnWorkflowResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.GetProjectAndIncludeNewOnWorkflowAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectAndIncludeNewOnWorkflowRequest request) {
            return base.Channel.GetProjectAndIncludeNewOnWorkflowAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectAndIncludeNewOnWorkflowResponse> GetProjectAndIncludeNewOnWorkflowAsync(string company, string project, bool mainRecordOnly, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectAndIncludeNewOnWorkflowRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectAndIncludeNewOnWorkflowRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.GetProjectAndIncludeNewOnWorkflowRequestBody();
            inValue.Body.company = company;
            inValue.Body.project = project;
            inValue.Body.mainRecordOnly = mainRecordOnly;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).GetProjectAndIncludeNewOnWorkflowAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.CreateProject(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectRequest request) {
            return base.Channel.CreateProject(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse CreateProject(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectObject project, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectRequestBody();
            inValue.Body.project = project;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).CreateProject(inValue);
            return retVal.Body.CreateProjectResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.CreateProjectAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectRequest request) {
            return base.Channel.CreateProjectAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectResponse> CreateProjectAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectObject project, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectRequestBody();
            inValue.Body.project = project;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).CreateProjectAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectsResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.CreateProjects(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectsRequest request) {
            return base.Channel.CreateProjects(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse CreateProjects(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectObject[] projects, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectsRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectsRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectsRequestBody();
            inValue.Body.projects = projects;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectsResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).CreateProjects(inValue);
            return retVal.Body.CreateProjectsResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectsResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.CreateProjectsAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectsRequest request) {
            return base.Channel.CreateProjectsAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectsResponse> CreateProjectsAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectObject[] projects, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectsRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectsRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CreateProjectsRequestBody();
            inValue.Body.projects = projects;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).CreateProjectsAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdateProject(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectRequest request) {
            return base.Channel.UpdateProject(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse UpdateProject(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectUnitType project, bool ignoreBlanks, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectRequestBody();
            inValue.Body.project = project;
            inValue.Body.ignoreBlanks = ignoreBlanks;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdateProject(inValue);
            return retVal.Body.UpdateProjectResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdateProjectAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectRequest request) {
            return base.Channel.UpdateProjectAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectResponse> UpdateProjectAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectUnitType project, bool ignoreBlanks, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectRequestBody();
            inValue.Body.project = project;
            inValue.Body.ignoreBlanks = ignoreBlanks;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdateProjectAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectExistsResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.ProjectExists(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectExistsRequest request) {
            return base.Channel.ProjectExists(request);
        }
        
        public bool ProjectExists(string company, string project, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectExistsRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectExistsRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectExistsRequestBody();
            inValue.Body.company = company;
            inValue.Body.project = project;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectExistsResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).ProjectExists(inValue);
            return retVal.Body.ProjectExistsResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectExistsResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.ProjectExistsAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectExistsRequest request) {
            return base.Channel.ProjectExistsAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectExistsResponse> ProjectExistsAsync(string company, string project, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectExistsRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectExistsRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectExistsRequestBody();
            inValue.Body.company = company;
            inValue.Body.project = project;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).ProjectExistsAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddWorkOrdersResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.AddWorkOrders(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddWorkOrdersRequest request) {
            return base.Channel.AddWorkOrders(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse AddWorkOrders(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WorkOrderUnitType[] workOrders, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddWorkOrdersRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddWorkOrdersRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddWorkOrdersRequestBody();
            inValue.Body.workOrders = workOrders;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddWorkOrdersResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).AddWorkOrders(inValue);
            return retVal.Body.AddWorkOrdersResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddWorkOrdersResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.AddWorkOrdersAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddWorkOrdersRequest request) {
            return base.Channel.AddWorkOrdersAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddWorkOrdersResponse> AddWorkOrdersAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WorkOrderUnitType[] workOrders, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddWorkOrdersRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddWorkOrdersRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddWorkOrdersRequestBody();
            inValue.Body.workOrders = workOrders;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).AddWorkOrdersAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateWorkOrdersResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdateWorkOrders(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateWorkOrdersRequest request) {
            return base.Channel.UpdateWorkOrders(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse UpdateWorkOrders(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WorkOrderUnitType[] workOrders, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateWorkOrdersRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateWorkOrdersRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateWorkOrdersRequestBody();
            inValue.Body.workOrders = workOrders;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateWorkOrdersResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdateWorkOrders(inValue);
            return retVal.Body.UpdateWorkOrdersResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateWorkOrdersResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdateWorkOrdersAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateWorkOrdersRequest request) {
            return base.Channel.UpdateWorkOrdersAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateWorkOrdersResponse> UpdateWorkOrdersAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WorkOrderUnitType[] workOrders, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateWorkOrdersRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateWorkOrdersRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateWorkOrdersRequestBody();
            inValue.Body.workOrders = workOrders;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdateWorkOrdersAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddActivitiesResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.AddActivities(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddActivitiesRequest request) {
            return base.Channel.AddActivities(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse AddActivities(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ActivityUnitType[] activities, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddActivitiesRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddActivitiesRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddActivitiesRequestBody();
            inValue.Body.activities = activities;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddActivitiesResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).AddActivities(inValue);
            return retVal.Body.AddActivitiesResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddActivitiesResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.AddActivitiesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddActivitiesRequest request) {
            return base.Channel.AddActivitiesAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddActivitiesResponse> AddActivitiesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ActivityUnitType[] activities, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddActivitiesRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddActivitiesRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddActivitiesRequestBody();
            inValue.Body.activities = activities;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).AddActivitiesAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateActivitiesResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdateActivities(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateActivitiesRequest request) {
            return base.Channel.UpdateActivities(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse UpdateActivities(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ActivityUnitType[] activities, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateActivitiesRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateActivitiesRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateActivitiesRequestBody();
            inValue.Body.activities = activities;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateActivitiesResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdateActivities(inValue);
            return retVal.Body.UpdateActivitiesResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateActivitiesResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdateActivitiesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateActivitiesRequest request) {
            return base.Channel.UpdateActivitiesAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateActivitiesResponse> UpdateActivitiesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ActivityUnitType[] activities, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateActivitiesRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateActivitiesRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateActivitiesRequestBody();
            inValue.Body.activities = activities;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdateActivitiesAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddConnectionsResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.AddConnections(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddConnectionsRequest request) {
            return base.Channel.AddConnections(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse AddConnections(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ConnectUnitType[] connections, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddConnectionsRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddConnectionsRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddConnectionsRequestBody();
            inValue.Body.connections = connections;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddConnectionsResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).AddConnections(inValue);
            return retVal.Body.AddConnectionsResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddConnectionsResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.AddConnectionsAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddConnectionsRequest request) {
            return base.Channel.AddConnectionsAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddConnectionsResponse> AddConnectionsAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ConnectUnitType[] connections, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddConnectionsRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddConnectionsRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddConnectionsRequestBody();
            inValue.Body.connections = connections;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).AddConnectionsAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateConnectionsResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdateConnections(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateConnectionsRequest request) {
            return base.Channel.UpdateConnections(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse UpdateConnections(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ConnectUnitType[] connections, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateConnectionsRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateConnectionsRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateConnectionsRequestBody();
            inValue.Body.connections = connections;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateConnectionsResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdateConnections(inValue);
            return retVal.Body.UpdateConnectionsResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateConnectionsResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdateConnectionsAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateConnectionsRequest request) {
            return base.Channel.UpdateConnectionsAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateConnectionsResponse> UpdateConnectionsAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ConnectUnitType[] connections, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateConnectionsRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateConnectionsRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateConnectionsRequestBody();
            inValue.Body.connections = connections;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdateConnectionsAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddPercentageCompleteResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.AddPercentageComplete(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddPercentageCompleteRequest request) {
            return base.Channel.AddPercentageComplete(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse AddPercentageComplete(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CompleteUnitType complete, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddPercentageCompleteRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddPercentageCompleteRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddPercentageCompleteRequestBody();
            inValue.Body.complete = complete;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddPercentageCompleteResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).AddPercentageComplete(inValue);
            return retVal.Body.AddPercentageCompleteResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddPercentageCompleteResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.AddPercentageCompleteAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddPercentageCompleteRequest request) {
            return base.Channel.AddPercentageCompleteAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddPercentageCompleteResponse> AddPercentageCompleteAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CompleteUnitType complete, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddPercentageCompleteRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddPercentageCompleteRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddPercentageCompleteRequestBody();
            inValue.Body.complete = complete;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).AddPercentageCompleteAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdatePercentageCompleteResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdatePercentageComplete(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdatePercentageCompleteRequest request) {
            return base.Channel.UpdatePercentageComplete(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse UpdatePercentageComplete(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CompleteUnitType complete, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdatePercentageCompleteRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdatePercentageCompleteRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdatePercentageCompleteRequestBody();
            inValue.Body.complete = complete;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdatePercentageCompleteResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdatePercentageComplete(inValue);
            return retVal.Body.UpdatePercentageCompleteResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdatePercentageCompleteResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdatePercentageCompleteAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdatePercentageCompleteRequest request) {
            return base.Channel.UpdatePercentageCompleteAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdatePercentageCompleteResponse> UpdatePercentageCompleteAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.CompleteUnitType complete, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdatePercentageCompleteRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdatePercentageCompleteRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdatePercentageCompleteRequestBody();
            inValue.Body.complete = complete;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdatePercentageCompleteAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddRelationValuesResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.AddRelationValues(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddRelationValuesRequest request) {
            return base.Channel.AddRelationValues(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse AddRelationValues(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.RelValueUnitType[] relvalues, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddRelationValuesRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddRelationValuesRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddRelationValuesRequestBody();
            inValue.Body.relvalues = relvalues;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddRelationValuesResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).AddRelationValues(inValue);
            return retVal.Body.AddRelationValuesResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddRelationValuesResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.AddRelationValuesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddRelationValuesRequest request) {
            return base.Channel.AddRelationValuesAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddRelationValuesResponse> AddRelationValuesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.RelValueUnitType[] relvalues, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddRelationValuesRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddRelationValuesRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddRelationValuesRequestBody();
            inValue.Body.relvalues = relvalues;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).AddRelationValuesAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateRelationValuesResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdateRelationValues(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateRelationValuesRequest request) {
            return base.Channel.UpdateRelationValues(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse UpdateRelationValues(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.RelValueUnitType[] relvalues, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateRelationValuesRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateRelationValuesRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateRelationValuesRequestBody();
            inValue.Body.relvalues = relvalues;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateRelationValuesResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdateRelationValues(inValue);
            return retVal.Body.UpdateRelationValuesResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateRelationValuesResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdateRelationValuesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateRelationValuesRequest request) {
            return base.Channel.UpdateRelationValuesAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateRelationValuesResponse> UpdateRelationValuesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.RelValueUnitType[] relvalues, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateRelationValuesRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateRelationValuesRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateRelationValuesRequestBody();
            inValue.Body.relvalues = relvalues;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdateRelationValuesAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceInformationResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdateInvoiceInformation(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceInformationRequest request) {
            return base.Channel.UpdateInvoiceInformation(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse UpdateInvoiceInformation(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.InvInfoUnitType invInfo, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceInformationRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceInformationRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceInformationRequestBody();
            inValue.Body.invInfo = invInfo;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceInformationResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdateInvoiceInformation(inValue);
            return retVal.Body.UpdateInvoiceInformationResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceInformationResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdateInvoiceInformationAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceInformationRequest request) {
            return base.Channel.UpdateInvoiceInformationAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceInformationResponse> UpdateInvoiceInformationAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.InvInfoUnitType invInfo, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceInformationRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceInformationRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceInformationRequestBody();
            inValue.Body.invInfo = invInfo;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdateInvoiceInformationAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddProjectInformationResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.AddProjectInformation(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddProjectInformationRequest request) {
            return base.Channel.AddProjectInformation(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse AddProjectInformation(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectInfoUnitType[] projectinfos, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddProjectInformationRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddProjectInformationRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddProjectInformationRequestBody();
            inValue.Body.projectinfos = projectinfos;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddProjectInformationResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).AddProjectInformation(inValue);
            return retVal.Body.AddProjectInformationResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddProjectInformationResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.AddProjectInformationAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddProjectInformationRequest request) {
            return base.Channel.AddProjectInformationAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddProjectInformationResponse> AddProjectInformationAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectInfoUnitType[] projectinfos, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddProjectInformationRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddProjectInformationRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddProjectInformationRequestBody();
            inValue.Body.projectinfos = projectinfos;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).AddProjectInformationAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectInformationResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdateProjectInformation(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectInformationRequest request) {
            return base.Channel.UpdateProjectInformation(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse UpdateProjectInformation(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectInfoUnitType[] projectinfos, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectInformationRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectInformationRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectInformationRequestBody();
            inValue.Body.projectinfos = projectinfos;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectInformationResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdateProjectInformation(inValue);
            return retVal.Body.UpdateProjectInformationResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectInformationResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdateProjectInformationAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectInformationRequest request) {
            return base.Channel.UpdateProjectInformationAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectInformationResponse> UpdateProjectInformationAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectInfoUnitType[] projectinfos, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectInformationRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectInformationRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateProjectInformationRequestBody();
            inValue.Body.projectinfos = projectinfos;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdateProjectInformationAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddInvoiceRulesResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.AddInvoiceRules(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddInvoiceRulesRequest request) {
            return base.Channel.AddInvoiceRules(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse AddInvoiceRules(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.InvRuleUnitType[] invRules, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddInvoiceRulesRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddInvoiceRulesRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddInvoiceRulesRequestBody();
            inValue.Body.invRules = invRules;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddInvoiceRulesResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).AddInvoiceRules(inValue);
            return retVal.Body.AddInvoiceRulesResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddInvoiceRulesResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.AddInvoiceRulesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddInvoiceRulesRequest request) {
            return base.Channel.AddInvoiceRulesAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddInvoiceRulesResponse> AddInvoiceRulesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.InvRuleUnitType[] invRules, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddInvoiceRulesRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddInvoiceRulesRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddInvoiceRulesRequestBody();
            inValue.Body.invRules = invRules;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).AddInvoiceRulesAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceRulesResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdateInvoiceRules(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceRulesRequest request) {
            return base.Channel.UpdateInvoiceRules(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse UpdateInvoiceRules(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.InvRuleUnitType[] invRules, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceRulesRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceRulesRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceRulesRequestBody();
            inValue.Body.invRules = invRules;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceRulesResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdateInvoiceRules(inValue);
            return retVal.Body.UpdateInvoiceRulesResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceRulesResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdateInvoiceRulesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceRulesRequest request) {
            return base.Channel.UpdateInvoiceRulesAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceRulesResponse> UpdateInvoiceRulesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.InvRuleUnitType[] invRules, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceRulesRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceRulesRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateInvoiceRulesRequestBody();
            inValue.Body.invRules = invRules;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdateInvoiceRulesAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddFlexiFieldsResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.AddFlexiFields(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddFlexiFieldsRequest request) {
            return base.Channel.AddFlexiFields(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse AddFlexiFields(string company, string project, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.FlexiGroupUnitType[] flexiGroupList, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddFlexiFieldsRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddFlexiFieldsRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddFlexiFieldsRequestBody();
            inValue.Body.company = company;
            inValue.Body.project = project;
            inValue.Body.flexiGroupList = flexiGroupList;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddFlexiFieldsResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).AddFlexiFields(inValue);
            return retVal.Body.AddFlexiFieldsResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddFlexiFieldsResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.AddFlexiFieldsAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddFlexiFieldsRequest request) {
            return base.Channel.AddFlexiFieldsAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddFlexiFieldsResponse> AddFlexiFieldsAsync(string company, string project, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.FlexiGroupUnitType[] flexiGroupList, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddFlexiFieldsRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddFlexiFieldsRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddFlexiFieldsRequestBody();
            inValue.Body.company = company;
            inValue.Body.project = project;
            inValue.Body.flexiGroupList = flexiGroupList;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).AddFlexiFieldsAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateFlexiFieldsResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdateFlexiFields(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateFlexiFieldsRequest request) {
            return base.Channel.UpdateFlexiFields(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse UpdateFlexiFields(string company, string project, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.FlexiGroupUnitType[] flexiGroupList, bool includeDataInResponse, bool ignoreBlanks, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateFlexiFieldsRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateFlexiFieldsRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateFlexiFieldsRequestBody();
            inValue.Body.company = company;
            inValue.Body.project = project;
            inValue.Body.flexiGroupList = flexiGroupList;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.ignoreBlanks = ignoreBlanks;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateFlexiFieldsResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdateFlexiFields(inValue);
            return retVal.Body.UpdateFlexiFieldsResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateFlexiFieldsResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdateFlexiFieldsAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateFlexiFieldsRequest request) {
            return base.Channel.UpdateFlexiFieldsAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateFlexiFieldsResponse> UpdateFlexiFieldsAsync(string company, string project, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.FlexiGroupUnitType[] flexiGroupList, bool includeDataInResponse, bool ignoreBlanks, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateFlexiFieldsRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateFlexiFieldsRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateFlexiFieldsRequestBody();
            inValue.Body.company = company;
            inValue.Body.project = project;
            inValue.Body.flexiGroupList = flexiGroupList;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.ignoreBlanks = ignoreBlanks;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdateFlexiFieldsAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddMilestonesResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.AddMilestones(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddMilestonesRequest request) {
            return base.Channel.AddMilestones(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse AddMilestones(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.MilestoneUnitType[] milestones, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddMilestonesRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddMilestonesRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddMilestonesRequestBody();
            inValue.Body.milestones = milestones;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddMilestonesResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).AddMilestones(inValue);
            return retVal.Body.AddMilestonesResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddMilestonesResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.AddMilestonesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddMilestonesRequest request) {
            return base.Channel.AddMilestonesAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddMilestonesResponse> AddMilestonesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.MilestoneUnitType[] milestones, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddMilestonesRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddMilestonesRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AddMilestonesRequestBody();
            inValue.Body.milestones = milestones;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).AddMilestonesAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateMilestonesResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdateMilestones(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateMilestonesRequest request) {
            return base.Channel.UpdateMilestones(request);
        }
        
        public ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.ProjectResponse UpdateMilestones(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.MilestoneUnitType[] milestones, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateMilestonesRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateMilestonesRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateMilestonesRequestBody();
            inValue.Body.milestones = milestones;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateMilestonesResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdateMilestones(inValue);
            return retVal.Body.UpdateMilestonesResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateMilestonesResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.UpdateMilestonesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateMilestonesRequest request) {
            return base.Channel.UpdateMilestonesAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateMilestonesResponse> UpdateMilestonesAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.MilestoneUnitType[] milestones, bool includeDataInResponse, ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.WSCredentials credentials) {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateMilestonesRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateMilestonesRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.UpdateMilestonesRequestBody();
            inValue.Body.milestones = milestones;
            inValue.Body.includeDataInResponse = includeDataInResponse;
            inValue.Body.credentials = credentials;
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).UpdateMilestonesAsync(inValue);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AboutResponse ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.About(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AboutRequest request) {
            return base.Channel.About(request);
        }
        
        public string About() {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AboutRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AboutRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AboutRequestBody();
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AboutResponse retVal = ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).About(inValue);
            return retVal.Body.AboutResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AboutResponse> ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project.AboutAsync(ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AboutRequest request) {
            return base.Channel.AboutAsync(request);
        }
        
        public System.Threading.Tasks.Task<ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AboutResponse> AboutAsync() {
            ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AboutRequest inValue = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AboutRequest();
            inValue.Body = new ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.AboutRequestBody();
            return ((ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService.Project)(this)).AboutAsync(inValue);
        }
    }
}
