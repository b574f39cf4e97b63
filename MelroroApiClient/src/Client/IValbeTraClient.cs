/*
 * Exposes five endpoint groups to callers, one get-only property per area.
 */
using Melroro.ApiClient.Api;

namespace Melroro.ApiClient.Client;

public interface IValbeTraClient
{
    ITimeReportEndpoints TimeReport { get; }
    IWorkorderEndpoints Workorder { get; }
    ISyncEndpoints Sync { get; }
    ITripsEndpoints Trips { get; }
    IObjectItemEndpoints ObjectItem { get; }
}
