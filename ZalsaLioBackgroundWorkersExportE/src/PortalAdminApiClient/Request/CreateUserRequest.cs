/*
 * User body for ExportUser, nested under data. There are no JsonProperty attributes, so the
 * lowercase C# names are the JSON names.
 */
namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient.Request;

public class CreateUserRequest
{
    public CreateUserDataRequest data { get; set; }
}

public class CreateUserDataRequest
{
    public int companyId { get; set; }
    public int groupId { get; set; }
    public string userId { get; set; }
    public string userName { get; set; }
    public string phoneNumber { get; set; }
    public bool active { get; set; }
    public string password { get; set; }
    public PropertyRequest[] properties { get; set; }
}
