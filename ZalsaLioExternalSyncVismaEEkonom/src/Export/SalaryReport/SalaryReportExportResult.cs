/*
 * Keeps the raw object returned by an export and exposes it as JSON for debugging. ReadBackId and
 * GuidId are never assigned, so both always stay null.
 */
using Newtonsoft.Json;
using ZalsaLio.Core.Services.ExternalSync;
using System;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.SalaryReport
{
    public class SalaryReportExportResult : IExternalSyncExportResult
    {
        private readonly object _result;

        public string DebugData => JsonConvert.SerializeObject(_result);

        public int? ReadBackId { get; }

        public Guid? GuidId { get; }

        public string UpdateId => null;

        public SalaryReportExportResult(object result)
        {
            _result = result;
        }
    }
}
