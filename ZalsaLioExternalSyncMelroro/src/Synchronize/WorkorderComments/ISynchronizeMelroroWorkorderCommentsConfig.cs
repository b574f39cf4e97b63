/*
 * Settings for a work-order comment sync job. Its credentials match
 * IValbeTraRepositoryFactory.Create, and Queries has the type that
 * INewWorkorderCommentsDto.Queries uses.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Melroro.Synchronize.WorkorderComments
{
    public interface ISynchronizeMelroroWorkorderCommentsConfig : IExternalSyncConfig
    {
        string Api { get; }
        string Username { get; }
        string Password { get; }
        string ExternalSystemName { get; }
        IEnumerable<DynamicQuery> Queries { get; }
        /// <summary>
        /// Both salesman ids are nullable, like SalesmanId in IAddWorkorderCommentDto and
        /// IAddTimeReportDto.
        /// </summary>
        int? InternalSalesmanId { get; }
        int? ExternalSalesmanId { get; }
    }
}
