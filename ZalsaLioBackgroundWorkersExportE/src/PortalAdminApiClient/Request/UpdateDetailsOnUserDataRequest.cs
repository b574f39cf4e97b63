/*
 * User details sent inside UpdateDetailsOnUserRequest.data. userDbId also forms the Users/{id}
 * path of the PUT, and groupId here is a string, unlike the int groupId in the other requests.
 */
namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient.Request
{
    public class UpdateDetailsOnUserDataRequest
    {
        public int userDbId { get; set; }
        public string userId { get; set; }
        public string groupId { get; set; }
        public int companyId { get; set; }
        public string userName { get; set; }
        public string phoneNumber { get; set; }
        public PropertyRequest[] properties { get; set; }
    }
}
