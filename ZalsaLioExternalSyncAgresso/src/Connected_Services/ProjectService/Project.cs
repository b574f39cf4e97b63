/*
 * WCF service contract for the ERP's project service, plus the request, response and unit types
 * its operations use. Each operation is declared twice: a blocking form and a Task-returning form
 * with the Async suffix. WCF folds the two into one operation that a client may call either way.
 * Every request wraps a Body holding the call's inputs and a WSCredentials, and every response
 * wraps a Body with one field named after the operation plus Result. The ConfigurationName is the
 * contract name an endpoint in the application configuration must give for a client of this
 * contract to bind to it.
 */
namespace ZalsaLio.ExternalSync.Agresso.Connected_Services.ProjectService {
    using System.ServiceModel;
    using System.Threading.Tasks;

    // The contract and types ProjectClient.cs names. IntegrationHelper builds the client but calls none
    // of its operations, so they keep WCF's default actions and the types hold only the fields the
    // client sets and reads: give an operation its SOAP shape (see DocArchive's CheckOut) before use.
    [ServiceContract(Namespace = "http://services.agresso.com/ProjectService/Project", ConfigurationName = "ProjectService.Project")]
    public interface Project {
        /// <summary>
        /// With no Action given, WCF builds each action from the contract namespace, the contract
        /// name and the operation name. GetProject goes out as the namespace followed by
        /// /Project/GetProject, and its default reply action is that action with Response appended.
        /// </summary>
        [OperationContract] GetProjectResponse GetProject(GetProjectRequest request);
        /// <summary>
        /// The Async twin shares GetProject's operation name and action, so both map to one message
        /// exchange. The Task completes when the reply arrives.
        /// </summary>
        [OperationContract] Task<GetProjectResponse> GetProjectAsync(GetProjectRequest request);
        /// <summary>
        /// GetProjects returns an array of ProjectObject for a ProjectUnitType filter. GetProject
        /// returns one ProjectObject for a company and project string.
        /// </summary>
        [OperationContract] GetProjectsResponse GetProjects(GetProjectsRequest request);
        [OperationContract] Task<GetProjectsResponse> GetProjectsAsync(GetProjectsRequest request);
        /// <summary>
        /// Takes the same company, project and mainRecordOnly inputs as GetProject but answers with
        /// a ProjectResponse rather than a ProjectObject.
        /// </summary>
        [OperationContract] GetProjectAndIncludeNewOnWorkflowResponse GetProjectAndIncludeNewOnWorkflow(GetProjectAndIncludeNewOnWorkflowRequest request);
        [OperationContract] Task<GetProjectAndIncludeNewOnWorkflowResponse> GetProjectAndIncludeNewOnWorkflowAsync(GetProjectAndIncludeNewOnWorkflowRequest request);
        /// <summary>
        /// CreateProject sends one ProjectObject and CreateProjects sends an array, yet both answer
        /// with a single ProjectResponse.
        /// </summary>
        [OperationContract] CreateProjectResponse CreateProject(CreateProjectRequest request);
        [OperationContract] Task<CreateProjectResponse> CreateProjectAsync(CreateProjectRequest request);
        [OperationContract] CreateProjectsResponse CreateProjects(CreateProjectsRequest request);
        [OperationContract] Task<CreateProjectsResponse> CreateProjectsAsync(CreateProjectsRequest request);
        /// <summary>
        /// UpdateProject sends a ProjectUnitType, not the ProjectObject that create and get use,
        /// and adds an ignoreBlanks flag.
        /// </summary>
        [OperationContract] UpdateProjectResponse UpdateProject(UpdateProjectRequest request);
        [OperationContract] Task<UpdateProjectResponse> UpdateProjectAsync(UpdateProjectRequest request);
        /// <summary>
        /// ProjectExists is the only operation in this contract with a bool result.
        /// </summary>
        [OperationContract] ProjectExistsResponse ProjectExists(ProjectExistsRequest request);
        [OperationContract] Task<ProjectExistsResponse> ProjectExistsAsync(ProjectExistsRequest request);
        /// <summary>
        /// Most operations from here to UpdateMilestones come as Add and Update pairs. Within a
        /// pair the request bodies carry the same fields, except that UpdateFlexiFields adds
        /// ignoreBlanks. Every result from AddWorkOrders to UpdateMilestones is a ProjectResponse.
        /// </summary>
        [OperationContract] AddWorkOrdersResponse AddWorkOrders(AddWorkOrdersRequest request);
        [OperationContract] Task<AddWorkOrdersResponse> AddWorkOrdersAsync(AddWorkOrdersRequest request);
        [OperationContract] UpdateWorkOrdersResponse UpdateWorkOrders(UpdateWorkOrdersRequest request);
        [OperationContract] Task<UpdateWorkOrdersResponse> UpdateWorkOrdersAsync(UpdateWorkOrdersRequest request);
        [OperationContract] AddActivitiesResponse AddActivities(AddActivitiesRequest request);
        [OperationContract] Task<AddActivitiesResponse> AddActivitiesAsync(AddActivitiesRequest request);
        [OperationContract] UpdateActivitiesResponse UpdateActivities(UpdateActivitiesRequest request);
        [OperationContract] Task<UpdateActivitiesResponse> UpdateActivitiesAsync(UpdateActivitiesRequest request);
        [OperationContract] AddConnectionsResponse AddConnections(AddConnectionsRequest request);
        [OperationContract] Task<AddConnectionsResponse> AddConnectionsAsync(AddConnectionsRequest request);
        [OperationContract] UpdateConnectionsResponse UpdateConnections(UpdateConnectionsRequest request);
        [OperationContract] Task<UpdateConnectionsResponse> UpdateConnectionsAsync(UpdateConnectionsRequest request);
        /// <summary>
        /// The percentage-complete pair, like UpdateInvoiceInformation, sends a single unit rather
        /// than an array of units.
        /// </summary>
        [OperationContract] AddPercentageCompleteResponse AddPercentageComplete(AddPercentageCompleteRequest request);
        [OperationContract] Task<AddPercentageCompleteResponse> AddPercentageCompleteAsync(AddPercentageCompleteRequest request);
        [OperationContract] UpdatePercentageCompleteResponse UpdatePercentageComplete(UpdatePercentageCompleteRequest request);
        [OperationContract] Task<UpdatePercentageCompleteResponse> UpdatePercentageCompleteAsync(UpdatePercentageCompleteRequest request);
        [OperationContract] AddRelationValuesResponse AddRelationValues(AddRelationValuesRequest request);
        [OperationContract] Task<AddRelationValuesResponse> AddRelationValuesAsync(AddRelationValuesRequest request);
        [OperationContract] UpdateRelationValuesResponse UpdateRelationValues(UpdateRelationValuesRequest request);
        [OperationContract] Task<UpdateRelationValuesResponse> UpdateRelationValuesAsync(UpdateRelationValuesRequest request);
        /// <summary>
        /// UpdateInvoiceInformation has no Add counterpart in this contract.
        /// </summary>
        [OperationContract] UpdateInvoiceInformationResponse UpdateInvoiceInformation(UpdateInvoiceInformationRequest request);
        [OperationContract] Task<UpdateInvoiceInformationResponse> UpdateInvoiceInformationAsync(UpdateInvoiceInformationRequest request);
        [OperationContract] AddProjectInformationResponse AddProjectInformation(AddProjectInformationRequest request);
        [OperationContract] Task<AddProjectInformationResponse> AddProjectInformationAsync(AddProjectInformationRequest request);
        [OperationContract] UpdateProjectInformationResponse UpdateProjectInformation(UpdateProjectInformationRequest request);
        [OperationContract] Task<UpdateProjectInformationResponse> UpdateProjectInformationAsync(UpdateProjectInformationRequest request);
        [OperationContract] AddInvoiceRulesResponse AddInvoiceRules(AddInvoiceRulesRequest request);
        [OperationContract] Task<AddInvoiceRulesResponse> AddInvoiceRulesAsync(AddInvoiceRulesRequest request);
        [OperationContract] UpdateInvoiceRulesResponse UpdateInvoiceRules(UpdateInvoiceRulesRequest request);
        [OperationContract] Task<UpdateInvoiceRulesResponse> UpdateInvoiceRulesAsync(UpdateInvoiceRulesRequest request);
        /// <summary>
        /// The flexi-field pair names the target with company and project strings beside the group
        /// list. The other unit operations carry only their units and flags.
        /// </summary>
        [OperationContract] AddFlexiFieldsResponse AddFlexiFields(AddFlexiFieldsRequest request);
        [OperationContract] Task<AddFlexiFieldsResponse> AddFlexiFieldsAsync(AddFlexiFieldsRequest request);
        [OperationContract] UpdateFlexiFieldsResponse UpdateFlexiFields(UpdateFlexiFieldsRequest request);
        [OperationContract] Task<UpdateFlexiFieldsResponse> UpdateFlexiFieldsAsync(UpdateFlexiFieldsRequest request);
        [OperationContract] AddMilestonesResponse AddMilestones(AddMilestonesRequest request);
        [OperationContract] Task<AddMilestonesResponse> AddMilestonesAsync(AddMilestonesRequest request);
        [OperationContract] UpdateMilestonesResponse UpdateMilestones(UpdateMilestonesRequest request);
        [OperationContract] Task<UpdateMilestonesResponse> UpdateMilestonesAsync(UpdateMilestonesRequest request);
        /// <summary>
        /// About takes a request body with no fields and returns a string result.
        /// </summary>
        [OperationContract] AboutResponse About(AboutRequest request);
        [OperationContract] Task<AboutResponse> AboutAsync(AboutRequest request);
    }

    /// <summary>
    /// Unit and object types with no members, so an instance of any of them carries no data.
    /// </summary>
    public class ActivityUnitType { }
    public class CompleteUnitType { }
    public class ConnectUnitType { }
    public class FlexiGroupUnitType { }
    public class InvInfoUnitType { }
    public class InvRuleUnitType { }
    public class MilestoneUnitType { }
    public class ProjectInfoUnitType { }
    public class ProjectObject { }
    public class ProjectResponse { }
    public class ProjectUnitType { }
    public class RelValueUnitType { }
    /// <summary>
    /// A separate type from the DocArchive and QueryEngine WSCredentials of the same simple name,
    /// so credentials built for one of those services cannot be assigned to this service's fields.
    /// This one has no members.
    /// </summary>
    public class WSCredentials { }
    public class WorkOrderUnitType { }
    public class GetProjectRequest { public GetProjectRequestBody Body; }
    /// <summary>
    /// Body members are public fields. An unset bool such as mainRecordOnly holds false rather than
    /// being absent, while unset reference fields stay null.
    /// </summary>
    public class GetProjectRequestBody { public string company; public string project; public bool mainRecordOnly; public WSCredentials credentials; }
    public class GetProjectResponse { public GetProjectResponseBody Body; }
    /// <summary>
    /// GetProjectResult is a ProjectObject, the same type CreateProject sends, so a fetched project
    /// has the type a create request expects.
    /// </summary>
    public class GetProjectResponseBody { public ProjectObject GetProjectResult; }
    public class GetProjectsRequest { public GetProjectsRequestBody Body; }
    public class GetProjectsRequestBody { public ProjectUnitType filter; public bool mainRecordOnly; public WSCredentials credentials; }
    public class GetProjectsResponse { public GetProjectsResponseBody Body; }
    public class GetProjectsResponseBody { public ProjectObject[] GetProjectsResult; }
    public class GetProjectAndIncludeNewOnWorkflowRequest { public GetProjectAndIncludeNewOnWorkflowRequestBody Body; }
    /// <summary>
    /// Same four fields as GetProject's body, so only the operation and its result type tell the
    /// two requests apart.
    /// </summary>
    public class GetProjectAndIncludeNewOnWorkflowRequestBody { public string company; public string project; public bool mainRecordOnly; public WSCredentials credentials; }
    public class GetProjectAndIncludeNewOnWorkflowResponse { public GetProjectAndIncludeNewOnWorkflowResponseBody Body; }
    public class GetProjectAndIncludeNewOnWorkflowResponseBody { public ProjectResponse GetProjectAndIncludeNewOnWorkflowResult; }
    public class CreateProjectRequest { public CreateProjectRequestBody Body; }
    /// <summary>
    /// includeDataInResponse appears on every create, add and update body, and as a bool it is
    /// false unless set.
    /// </summary>
    public class CreateProjectRequestBody { public ProjectObject project; public bool includeDataInResponse; public WSCredentials credentials; }
    public class CreateProjectResponse { public CreateProjectResponseBody Body; }
    public class CreateProjectResponseBody { public ProjectResponse CreateProjectResult; }
    public class CreateProjectsRequest { public CreateProjectsRequestBody Body; }
    /// <summary>
    /// projects is an array of ProjectObject, yet CreateProjectsResult is one ProjectResponse for
    /// the whole batch.
    /// </summary>
    public class CreateProjectsRequestBody { public ProjectObject[] projects; public bool includeDataInResponse; public WSCredentials credentials; }
    public class CreateProjectsResponse { public CreateProjectsResponseBody Body; }
    public class CreateProjectsResponseBody { public ProjectResponse CreateProjectsResult; }
    public class UpdateProjectRequest { public UpdateProjectRequestBody Body; }
    /// <summary>
    /// ignoreBlanks appears only here and in UpdateFlexiFieldsRequestBody.
    /// </summary>
    public class UpdateProjectRequestBody { public ProjectUnitType project; public bool ignoreBlanks; public bool includeDataInResponse; public WSCredentials credentials; }
    public class UpdateProjectResponse { public UpdateProjectResponseBody Body; }
    public class UpdateProjectResponseBody { public ProjectResponse UpdateProjectResult; }
    public class ProjectExistsRequest { public ProjectExistsRequestBody Body; }
    public class ProjectExistsRequestBody { public string company; public string project; public WSCredentials credentials; }
    public class ProjectExistsResponse { public ProjectExistsResponseBody Body; }
    /// <summary>
    /// As a bool, ProjectExistsResult cannot be null, so the type alone cannot tell an absent
    /// answer from false.
    /// </summary>
    public class ProjectExistsResponseBody { public bool ProjectExistsResult; }
    public class AddWorkOrdersRequest { public AddWorkOrdersRequestBody Body; }
    /// <summary>
    /// Work orders, like activities, connections and most unit lists below, go as arrays so one
    /// call can carry several units.
    /// </summary>
    public class AddWorkOrdersRequestBody { public WorkOrderUnitType[] workOrders; public bool includeDataInResponse; public WSCredentials credentials; }
    public class AddWorkOrdersResponse { public AddWorkOrdersResponseBody Body; }
    public class AddWorkOrdersResponseBody { public ProjectResponse AddWorkOrdersResult; }
    public class UpdateWorkOrdersRequest { public UpdateWorkOrdersRequestBody Body; }
    public class UpdateWorkOrdersRequestBody { public WorkOrderUnitType[] workOrders; public bool includeDataInResponse; public WSCredentials credentials; }
    public class UpdateWorkOrdersResponse { public UpdateWorkOrdersResponseBody Body; }
    public class UpdateWorkOrdersResponseBody { public ProjectResponse UpdateWorkOrdersResult; }
    public class AddActivitiesRequest { public AddActivitiesRequestBody Body; }
    public class AddActivitiesRequestBody { public ActivityUnitType[] activities; public bool includeDataInResponse; public WSCredentials credentials; }
    public class AddActivitiesResponse { public AddActivitiesResponseBody Body; }
    public class AddActivitiesResponseBody { public ProjectResponse AddActivitiesResult; }
    public class UpdateActivitiesRequest { public UpdateActivitiesRequestBody Body; }
    public class UpdateActivitiesRequestBody { public ActivityUnitType[] activities; public bool includeDataInResponse; public WSCredentials credentials; }
    public class UpdateActivitiesResponse { public UpdateActivitiesResponseBody Body; }
    public class UpdateActivitiesResponseBody { public ProjectResponse UpdateActivitiesResult; }
    public class AddConnectionsRequest { public AddConnectionsRequestBody Body; }
    public class AddConnectionsRequestBody { public ConnectUnitType[] connections; public bool includeDataInResponse; public WSCredentials credentials; }
    public class AddConnectionsResponse { public AddConnectionsResponseBody Body; }
    public class AddConnectionsResponseBody { public ProjectResponse AddConnectionsResult; }
    public class UpdateConnectionsRequest { public UpdateConnectionsRequestBody Body; }
    public class UpdateConnectionsRequestBody { public ConnectUnitType[] connections; public bool includeDataInResponse; public WSCredentials credentials; }
    public class UpdateConnectionsResponse { public UpdateConnectionsResponseBody Body; }
    public class UpdateConnectionsResponseBody { public ProjectResponse UpdateConnectionsResult; }
    public class AddPercentageCompleteRequest { public AddPercentageCompleteRequestBody Body; }
    /// <summary>
    /// complete is a single CompleteUnitType in both the add and update bodies.
    /// </summary>
    public class AddPercentageCompleteRequestBody { public CompleteUnitType complete; public bool includeDataInResponse; public WSCredentials credentials; }
    public class AddPercentageCompleteResponse { public AddPercentageCompleteResponseBody Body; }
    public class AddPercentageCompleteResponseBody { public ProjectResponse AddPercentageCompleteResult; }
    public class UpdatePercentageCompleteRequest { public UpdatePercentageCompleteRequestBody Body; }
    public class UpdatePercentageCompleteRequestBody { public CompleteUnitType complete; public bool includeDataInResponse; public WSCredentials credentials; }
    public class UpdatePercentageCompleteResponse { public UpdatePercentageCompleteResponseBody Body; }
    public class UpdatePercentageCompleteResponseBody { public ProjectResponse UpdatePercentageCompleteResult; }
    public class AddRelationValuesRequest { public AddRelationValuesRequestBody Body; }
    public class AddRelationValuesRequestBody { public RelValueUnitType[] relvalues; public bool includeDataInResponse; public WSCredentials credentials; }
    public class AddRelationValuesResponse { public AddRelationValuesResponseBody Body; }
    public class AddRelationValuesResponseBody { public ProjectResponse AddRelationValuesResult; }
    public class UpdateRelationValuesRequest { public UpdateRelationValuesRequestBody Body; }
    public class UpdateRelationValuesRequestBody { public RelValueUnitType[] relvalues; public bool includeDataInResponse; public WSCredentials credentials; }
    public class UpdateRelationValuesResponse { public UpdateRelationValuesResponseBody Body; }
    public class UpdateRelationValuesResponseBody { public ProjectResponse UpdateRelationValuesResult; }
    public class UpdateInvoiceInformationRequest { public UpdateInvoiceInformationRequestBody Body; }
    public class UpdateInvoiceInformationRequestBody { public InvInfoUnitType invInfo; public bool includeDataInResponse; public WSCredentials credentials; }
    public class UpdateInvoiceInformationResponse { public UpdateInvoiceInformationResponseBody Body; }
    public class UpdateInvoiceInformationResponseBody { public ProjectResponse UpdateInvoiceInformationResult; }
    public class AddProjectInformationRequest { public AddProjectInformationRequestBody Body; }
    public class AddProjectInformationRequestBody { public ProjectInfoUnitType[] projectinfos; public bool includeDataInResponse; public WSCredentials credentials; }
    public class AddProjectInformationResponse { public AddProjectInformationResponseBody Body; }
    public class AddProjectInformationResponseBody { public ProjectResponse AddProjectInformationResult; }
    public class UpdateProjectInformationRequest { public UpdateProjectInformationRequestBody Body; }
    public class UpdateProjectInformationRequestBody { public ProjectInfoUnitType[] projectinfos; public bool includeDataInResponse; public WSCredentials credentials; }
    public class UpdateProjectInformationResponse { public UpdateProjectInformationResponseBody Body; }
    public class UpdateProjectInformationResponseBody { public ProjectResponse UpdateProjectInformationResult; }
    public class AddInvoiceRulesRequest { public AddInvoiceRulesRequestBody Body; }
    public class AddInvoiceRulesRequestBody { public InvRuleUnitType[] invRules; public bool includeDataInResponse; public WSCredentials credentials; }
    public class AddInvoiceRulesResponse { public AddInvoiceRulesResponseBody Body; }
    public class AddInvoiceRulesResponseBody { public ProjectResponse AddInvoiceRulesResult; }
    public class UpdateInvoiceRulesRequest { public UpdateInvoiceRulesRequestBody Body; }
    public class UpdateInvoiceRulesRequestBody { public InvRuleUnitType[] invRules; public bool includeDataInResponse; public WSCredentials credentials; }
    public class UpdateInvoiceRulesResponse { public UpdateInvoiceRulesResponseBody Body; }
    public class UpdateInvoiceRulesResponseBody { public ProjectResponse UpdateInvoiceRulesResult; }
    public class AddFlexiFieldsRequest { public AddFlexiFieldsRequestBody Body; }
    /// <summary>
    /// company and project sit outside the group list, so one call carries groups for a single
    /// company and project pair.
    /// </summary>
    public class AddFlexiFieldsRequestBody { public string company; public string project; public FlexiGroupUnitType[] flexiGroupList; public bool includeDataInResponse; public WSCredentials credentials; }
    public class AddFlexiFieldsResponse { public AddFlexiFieldsResponseBody Body; }
    public class AddFlexiFieldsResponseBody { public ProjectResponse AddFlexiFieldsResult; }
    public class UpdateFlexiFieldsRequest { public UpdateFlexiFieldsRequestBody Body; }
    /// <summary>
    /// ignoreBlanks sits after includeDataInResponse here but before it in
    /// UpdateProjectRequestBody.
    /// </summary>
    public class UpdateFlexiFieldsRequestBody { public string company; public string project; public FlexiGroupUnitType[] flexiGroupList; public bool includeDataInResponse; public bool ignoreBlanks; public WSCredentials credentials; }
    public class UpdateFlexiFieldsResponse { public UpdateFlexiFieldsResponseBody Body; }
    public class UpdateFlexiFieldsResponseBody { public ProjectResponse UpdateFlexiFieldsResult; }
    public class AddMilestonesRequest { public AddMilestonesRequestBody Body; }
    public class AddMilestonesRequestBody { public MilestoneUnitType[] milestones; public bool includeDataInResponse; public WSCredentials credentials; }
    public class AddMilestonesResponse { public AddMilestonesResponseBody Body; }
    public class AddMilestonesResponseBody { public ProjectResponse AddMilestonesResult; }
    public class UpdateMilestonesRequest { public UpdateMilestonesRequestBody Body; }
    public class UpdateMilestonesRequestBody { public MilestoneUnitType[] milestones; public bool includeDataInResponse; public WSCredentials credentials; }
    public class UpdateMilestonesResponse { public UpdateMilestonesResponseBody Body; }
    public class UpdateMilestonesResponseBody { public ProjectResponse UpdateMilestonesResult; }
    /// <summary>
    /// About's request body has no fields, and its response body carries the service's answer as
    /// the string AboutResult.
    /// </summary>
    public class AboutRequest { public AboutRequestBody Body; }
    public class AboutRequestBody { }
    public class AboutResponse { public AboutResponseBody Body; }
    public class AboutResponseBody { public string AboutResult; }
}
