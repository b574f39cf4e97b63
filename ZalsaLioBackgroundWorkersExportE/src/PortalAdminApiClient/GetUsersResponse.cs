/*
 * Shapes the JSON reply of the string overload of GetUser, whose data array holds the users that
 * match, each with its database id, company id and company name.
 */
namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient
{
    public class GetUsersResponse
    {
        public GetUsersDataResponse[] data { get; set; }
    }

    public class GetUsersDataResponse
    {
        public int userDbId { get; set; }
        public int companyId { get; set; }
        public string userId { get; set; }
        public string userName { get; set; }
        public string companyName { get; set; }
    }
}
