/*
 * Body posted to Users/removecompany, identifying the user by database id.
 */
namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient.Request
{
    public class RemoveUserFromCompanyRequest
    {
        public int userDbId { get; set; }
        public int companyId { get; set; }
    }
}
