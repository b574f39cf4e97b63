/*
 * Adapts the workorder-status export config to IExternalWorkorderUpdatesModel, exposing company
 * id, source system name and FetchFrom cut-off, each read from the config whenever the property is
 * accessed.
 */
using System;
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.ExternalSync.Melroro.Exports.WorkorderStatus
{
    public class ExternalWorkorderUpdatesModel : IExternalWorkorderUpdatesModel
    {
        private readonly IExportMelroroWorkorderStatusConfig _config;

        public int CompanyId => _config.CompanyId;

        public string? ExternalSystem => _config.ExternalMelroroSystemName;

        public DateTime? FetchFrom => _config.FetchFrom;

        public ExternalWorkorderUpdatesModel(IExportMelroroWorkorderStatusConfig config)
        {
            _config = config;
        }
    }
}
