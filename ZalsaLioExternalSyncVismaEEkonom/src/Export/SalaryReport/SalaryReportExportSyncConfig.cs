/*
 * Maps Company and the first four parameter slots of an ExternalSyncConfig to named settings for
 * salary report export.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using System.IO;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.SalaryReport
{
    public class SalaryReportExportSyncConfig
    {
        private readonly ExternalSyncConfig _config;

        public int CompanyId
        {
            // An unset Company throws InvalidDataException here, while ExportSyncConfig throws
            // NullReferenceException for the same case.
            get => _config.Company ?? throw new InvalidDataException("Company is null");
        }

        public string BaseUrl => _config.Parameter1;

        public string ClientId => _config.Parameter2;

        public string ClientSecret => _config.Parameter3;

        public string IdentityBaseUrl => _config.Parameter4;

        public SalaryReportExportSyncConfig(ExternalSyncConfig config)
        {
            _config = config;
        }
    }
}
