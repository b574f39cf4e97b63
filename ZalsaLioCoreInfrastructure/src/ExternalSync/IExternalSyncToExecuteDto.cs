/*
 * Filters the rows to execute by one company and a set of object types.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.Infrastructure.ExternalSync
{
    public interface IExternalSyncToExecuteDto
    {
        int CompanyId { get; }

        IEnumerable<ExternalSyncObjectType> ExternalSyncObjectTypes { get; }
    }
}
