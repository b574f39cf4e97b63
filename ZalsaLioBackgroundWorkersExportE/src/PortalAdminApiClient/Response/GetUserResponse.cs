namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient.Response;

/// <summary>
/// Reply of GET Users/{id}. No caller reads a field of it yet, so none is declared.
/// </summary>
public class GetUserResponse
{
}
