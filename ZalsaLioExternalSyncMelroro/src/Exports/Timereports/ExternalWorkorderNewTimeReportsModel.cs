/*
 * Adapts the time-report export config to IExternalWorkorderNewTimeReportsModel, exposing its
 * FetchFrom cut-off and the source system name (Parameter4, or "Melroro" when empty), both read
 * from the config on each access.
 */
using ZalsaLio.Core.Services.Workorder;
using System;

namespace ZalsaLio.ExternalSync.Melroro.Exports.Timereports
{
    public class ExternalWorkorderNewTimeReportsModel : IExternalWorkorderNewTimeReportsModel
    {
        private readonly IExportMelroroTimeReportsConfig _config;

        public DateTime FetchFrom => _config.FetchFrom;
        public string? ExternalSystem => _config.ExternalMelroroSystemName;

        public ExternalWorkorderNewTimeReportsModel(IExportMelroroTimeReportsConfig config)
        {
            _config = config;
        }
    }
}
