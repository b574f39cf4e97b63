/*
 * Groups the version 1 API into cabinet, key, user and log routes.
 */
namespace Quarato.ApiClient.Interfaces
{
    public interface IQuaratoApiClientV1
    {
        IV1CabinetsRoute Cabinets { get; }
        IV1KeysRoute Keys { get; }
        IV1UsersRoute Users { get; }
        IV1LogsRoute Logs { get; }
    }
}
