/*
 * Groups the version 2 API routes, adding separate routes for key accesses and cabinet files
 * beyond version 1.
 */
namespace Quarato.ApiClient.Interfaces
{
    public interface IQuaratoApiClientV2
    {
        IV2CabinetsRoute Cabinets { get; }
        IV2KeysRoute Keys { get; }
        IV2UsersRoute Users { get; }
        IV2AccessesRoute Accesses { get; }
        IV2LogsRoute Logs { get; }
        IV2CabinetFilesRoute CabinetFiles { get; }
    }
}
