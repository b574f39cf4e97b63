/*
 * Builds the supplier creation export provider for sync items of type SupplierCreate. Create makes
 * a token manager from the config's identity URL and company id. It wraps that in an accounting
 * API repository using the config's base URL and client credentials, then passes the repository
 * and the company id to SupplierCreateExport. It uses IdentityBaseUrl and BaseUrl, not the auth
 * and time-record URLs of the salary report factory.
 */
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Suppliers
{
    public class SupplierCreateExportFactory : IVismaEEkonomiExportFactory
    {
        private readonly ITokenRepository _tokenRepository;

        public SupplierCreateExportFactory(ITokenRepository tokenRepository)
        {
            _tokenRepository = tokenRepository;
        }

        public ExternalSyncObjectType ExternalSyncObjectType => ExternalSyncObjectType.SupplierCreate;

        public bool AppliesTo(IExternalSyncModelResult model)
        {
            return model.ObjectType == ExternalSyncObjectType;
        }

        public IVismaEEkonomiExportProvider Create(ExportSyncConfig config)
        {
            TokenManager tokenManager = new TokenManager(config.IdentityBaseUrl, config.CompanyId, _tokenRepository, "");
            VismaEEkonomiRepository repository = new VismaEEkonomiRepository(config.BaseUrl, tokenManager, config.ClientId, config.ClientSecret);

            return new SupplierCreateExport(repository, config.CompanyId);
        }
    }
}
