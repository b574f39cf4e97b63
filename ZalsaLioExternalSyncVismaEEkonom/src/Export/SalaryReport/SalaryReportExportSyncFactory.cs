/*
 * Builds the salary report export provider for sync items of object type SalaryReport, which
 * AppliesTo selects by the model's ObjectType. Create wires a token manager from the config's auth
 * URL and company id into a new time-record API client. It then passes that client, the config and
 * the report repository to SalaryReportExportSync. Each Create call builds a fresh token manager
 * and client.
 */
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Infrastructure.SalaryReport;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.SalaryReport
{
    public class SalaryReportExportSyncFactory :IVismaEEkonomiExportFactory
    {
        private readonly ITokenRepository _tokenRepository;
        private readonly ISalaryReportRepository _salaryReportRepository;

        public SalaryReportExportSyncFactory(
            ITokenRepository tokenRepository,
            ISalaryReportRepository salaryReportRepository
        )
        {
            _tokenRepository = tokenRepository;
            _salaryReportRepository = salaryReportRepository;
        }

        public ExternalSyncObjectType ExternalSyncObjectType => ExternalSyncObjectType.SalaryReport;

        public bool AppliesTo(IExternalSyncModelResult model)
        {
            return model.ObjectType == ExternalSyncObjectType;
        }

        public IVismaEEkonomiExportProvider Create(ExportSyncConfig config)
        {
            TokenManager tokenManager = new TokenManager(config.AuthBaseUrl, config.CompanyId, _tokenRepository, "");
            IVismaVlsApiClient repository = new VismaVlsApiClient(config.SpirisBaseUrl, tokenManager, config.ClientId, config.ClientSecret);
            return new SalaryReportExportSync(repository, config, _salaryReportRepository);
        }
    }
}
