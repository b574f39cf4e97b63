/*
 * Holds the filter ExportFile.Run passes to GetExternalWorkordersByStatuses; callers set company,
 * system and FetchFrom, while both status lists start empty unless assigned.
 */
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.Enums;
using System;

namespace ZalsaLio.ExternalSync.Planon.Export.File
{
    public class GetExternalWorkordersByStatusesModel : IGetExternalWorkordersByStatusesModel
    {
        public int CompanyId { get; set; }
        public string ExternalSystem { get; set; }
        public DateTime? FetchFrom { get; set; }
        public WorkorderStatus[] IncludeStatus { get; set; } = Array.Empty<WorkorderStatus>();
        public WorkorderStatus[] ExcludeStatus { get; set; } = Array.Empty<WorkorderStatus>();
    }
}
