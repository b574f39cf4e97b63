/*
 * Supplies the create provider for project exports. It claims ExportProject models that are not
 * updates, and for each config it wires a token manager and API repository for that company into a
 * new ProjectCreateExport.
 */
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Projects
{
    public class ProjectCreateExportFactory : IVismaEEkonomiExportFactory
    {
        private readonly ITokenRepository _tokenRepository;
        private readonly IImportedCustomerService _importedCustomerService;
        
        public ProjectCreateExportFactory(ITokenRepository tokenRepository, IImportedCustomerService importedCustomerService)
        {
            _tokenRepository = tokenRepository;
            _importedCustomerService = importedCustomerService;
        }

        public ExternalSyncObjectType ExternalSyncObjectType => ExternalSyncObjectType.ExportProject;

        public bool AppliesTo(IExternalSyncModelResult model)
        {
            // This is the opposite of the update factory's IsUpdate() test, so each ExportProject
            // model matches exactly one of the two project factories.
            return model.ObjectType == ExternalSyncObjectType &&
                   model.IsUpdate() == false;
        }

        public IVismaEEkonomiExportProvider Create(ExportSyncConfig config)
        {
            // A new token manager and repository are built on each call, so every provider is
            // bound to the URLs, credentials and company of its own config.
            var tokenManager = new TokenManager(config.IdentityBaseUrl, config.CompanyId, _tokenRepository);
            var vismaEEkonomiRepository = new VismaEEkonomiRepository(config.BaseUrl, tokenManager, config.ClientId, config.ClientSecret);
            return new ProjectCreateExport(vismaEEkonomiRepository, _importedCustomerService, config);
        }
    }
}
