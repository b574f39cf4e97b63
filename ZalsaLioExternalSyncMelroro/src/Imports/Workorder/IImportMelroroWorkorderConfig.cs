/*
 * Settings for a work-order import job. Api, Username and Password match the three arguments of
 * IValbeTraRepositoryFactory.Create.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Melroro.Imports.Workorder
{
    public interface IImportMelroroWorkorderConfig : IExternalSyncConfig
    {
        string Api { get; }
        string Username { get; }
        string Password { get; }
        string DefaultProject { get; }
        string ExternalMelroroSystemName { get; }

        IEnumerable<DynamicQuery> Queries { get; }
        bool AllowUpdate { get; }
        /// <summary>
        /// SyncCreated has the same name and type as INewWorkordersDto.SyncCreated.
        /// </summary>
        DateTime SyncCreated { get; }
    }
}
