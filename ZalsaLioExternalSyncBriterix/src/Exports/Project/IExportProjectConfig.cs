/*
 * Settings for the project export; its Queries are appended after the built-in filters in
 * ProjectQueryModel.
 */
using System.Collections.Generic;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.DynamicQuery;

namespace ZalsaLio.ExternalSync.Briterix.Exports.Project {
    public interface IExportProjectConfig : IExternalSyncConfig {
        string Url { get; }
        IEnumerable<DynamicQuery> Queries { get; }
        string Token { get; }
    }
}
