/*
 * Builds customer-import jobs. For a matching configuration it wraps the settings and creates a
 * token manager for the company's identity endpoint. It then creates a Visma eEkonomi repository
 * that uses the manager and the client credentials, and returns a new ImportCustomers. The
 * customer service and token repository are injected once and shared by all jobs.
 */
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Customers
{
    public class ImportCustomersFactory : IExternalSyncFactory
    {
        private readonly IImportedCustomerService _importedCustomerService;

        private readonly ITokenRepository _tokenRepository;

        public ImportCustomersFactory(IImportedCustomerService importedCustomerService, ITokenRepository tokenRepository)
        {
            _importedCustomerService = importedCustomerService;
            _tokenRepository = tokenRepository;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new ImportCustomersConfig(syncConfig);
            
            // Reading CompanyId here makes a configuration without a company throw at creation,
            // before any request is sent.
            var tokenManager = new TokenManager(config.IdentityBaseUrl, config.CompanyId, _tokenRepository);
                
            var vismaEEkonomiRepository =
                new VismaEEkonomiRepository(config.BaseUrl,tokenManager, config.ClientId, config.ClientSecret);
            
            return new ImportCustomers(vismaEEkonomiRepository, _importedCustomerService, config);
        }

        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            // Selects this factory only for the V2 customer import resource type.
            return (int)ExternalSyncType.ImportVismaeEkonomiV2Customer == externalSyncConfig.ResourceType;
        }
    }
}
