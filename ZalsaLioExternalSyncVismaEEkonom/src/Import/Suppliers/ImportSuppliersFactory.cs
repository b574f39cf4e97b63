/*
 * Builds a supplier import job from a sync config. It wraps the config, creates a token manager
 * against the identity URL for the company, and gives ImportSuppliers a Visma eEkonomi repository
 * built from the base URL and the client credentials. AppliesTo selects this factory only for the
 * VismaEEkonomiImportSupplier resource type.
 */
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.ImportedSupplier;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Suppliers
{
    public class ImportSuppliersFactory : IExternalSyncFactory
    {
        private readonly IImportedSupplierService _importedSupplierservice;
        private readonly ITokenRepository _tokenRepository;

        public ImportSuppliersFactory(IImportedSupplierService importedSupplierservice, ITokenRepository tokenRepository)
        {
            _importedSupplierservice = importedSupplierservice;
            _tokenRepository = tokenRepository;
        }


        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportSuppliersConfig(syncConfig);
            // CompanyId is read here, so a config without a company throws before any repository
            // or job is created.
            var tokenManager = new TokenManager(config.IdentityBaseUrl, config.CompanyId, _tokenRepository, "");
            return new ImportSuppliers(new VismaEEkonomiRepository(config.BaseUrl, tokenManager, config.ClientId, config.ClientSecret), _importedSupplierservice, config);
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncResourceType.VismaEEkonomiImportSupplier;
        }
    }
}
