/*
 * Export result for a project create or update. Its DebugData is the sent project payload as JSON.
 */
using System;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Projects
{
    public class ProjectExportResult : IExternalSyncExportResult
    {
        private readonly ProjectExport _project;
        /// <summary>
        /// Serialized again on each read, so it shows the payload as it is at that moment.
        /// </summary>
        public string DebugData => Newtonsoft.Json.JsonConvert.SerializeObject(_project);
        public int? ReadBackId { get; }

        public Guid? GuidId { get; }

        public string UpdateId { get; }
        public ProjectExportResult(ProjectExport project)
        {
            _project = project;
        }
    }
}
