/*
 * Body that UpdateSubdivisionOnUser posts to Users/addorupdatesubdivision. It names the user by
 * string userId and places the user in a company, group and endpoint. subdivisionDefinition nests
 * the subdivision id together with its external company number and id.
 */
namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient.Request
{
    public class UpdateSubdivisionOnUserDefinitionRequest
    {
        public int subdivisionId { get; set; }
        public int externalCompanyNumber { get; set; }
        public string externalCompanyId { get; set; }
    }

    public class UpdateSubdivisionOnUserRequest
    {
        public string userId { get; set; }
        public int companyId { get; set; }
        public int groupId { get; set; }
        public string externalCompanyUser { get; set; }
        public int endpointId { get; set; }
        public UpdateSubdivisionOnUserDefinitionRequest subdivisionDefinition { get; set; }
    }
}
