/*
 * Passes the config's external system and fetch start to the new-time-report query. A null
 * FetchFrom becomes DateTime.MinValue here, unlike the nullable value in the updates model.
 */
using ZalsaLio.Core.Services.Workorder;
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Estatelogs.Exports.UpdateServiceRequestStatus
{
    class ExternalWorkorderNewTimeReportsModel : IExternalWorkorderNewTimeReportsModel
    {
        private readonly IUpdateServiceRequestConfig _config;

        public DateTime FetchFrom => _config.FetchFrom.GetValueOrDefault();
        public string ExternalSystem => _config.ExternalSystem;

        public ExternalWorkorderNewTimeReportsModel(IUpdateServiceRequestConfig config)
        {
            _config = config;
        }
    }
}
