/*
 * Wraps the sync config as the query model for workorder updates. Company, external system and
 * fetch start are read live from the config on each access, and FetchFrom stays nullable.
 */
using ZalsaLio.Core.Services.Workorder;
using System;

namespace ZalsaLio.ExternalSync.Estatelogs.Exports.UpdateServiceRequestStatus
{
    public class ExternalWorkorderUpdatesModel : IExternalWorkorderUpdatesModel
    {
        private readonly IUpdateServiceRequestConfig _config;

        public int CompanyId => _config.Company;
        public string ExternalSystem => _config.ExternalSystem;
        public DateTime? FetchFrom => _config.FetchFrom;

        public ExternalWorkorderUpdatesModel(IUpdateServiceRequestConfig config)
        {
            _config = config;
        }
    }
}
