/*
 * Body that AddOrUpdateCompanyOnUser posts, naming the user by string id together with company and
 * group ids.
 */
namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient.Request
{
    public class AddOrUpdateCompanyOnUserRequest
    {
        public string userId { get; set; }
        public int companyId { get; set; }
        public int groupId { get; set; }
    }
}
