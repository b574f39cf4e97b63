/*
 * Persistence operations keyed by company, salesman id, or external id and system. They cover
 * config parameter writes, salesman lookup and deletion, supervisor links and access-group
 * changes.
 */
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using ZalsaLio.Core.Types;
using ZalsaLio.ExternalSync.MicrosoftEntra.Repository.Models;

namespace ZalsaLio.ExternalSync.MicrosoftEntra.Repository;

public interface IUsersRepository
{
    Task SetExternalSyncConfigParameterValue(int externalSyncConfigId, string parameterName, string value, CancellationToken cancellationToken);

    /// <summary>
    /// Argument order here is externalId then externalSystem, the reverse of
    /// GetSalesmanIdByExternalData.
    /// </summary>
    Task DeleteUserByExternalData(MessageLogger logger, int companyId, string externalId, string externalSystem, CancellationToken cancellationToken);

    Task<List<MelroroGroupModel>> GetGroups(int companyId, string externalSystem, CancellationToken cancellationToken);
    Task<int?> GetSalesmanIdByExternalData(string externalSystem, string externalId, CancellationToken ct);
    Task<bool> SalesmanHasAccess(int salesmanId, string accessName, CancellationToken ct);
    Task SetSalesmanSupervisor(int salesmanId, int supervisorId, CancellationToken ct);
    Task RemoveGroupAccess(int salesmanId, int accessGroupId, CancellationToken cancellationToken);
    /// <summary>
    /// Takes the salesman's external id and system, while RemoveGroupAccess takes the internal
    /// salesman id.
    /// </summary>
    Task AddGroupAccess(int companyId, string salesmanExternalId, string externalSystem, int accessGroupId, CancellationToken cancellationToken);
}
