/*
 * Supplies the update provider for project exports. It claims ExportProject models that are
 * updates, and for each config it builds a token manager and API repository for that company
 * around a new ProjectUpdateExport.
 */
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.Core.Services.ImportedProject;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Projects
{
    public class ProjectUpdateExportFactory : IVismaEEkonomiExportFactory
    {
        private readonly ITokenRepository _tokenRepository;
        private readonly IImportedCustomerService _importedCustomerService;
        private readonly IImportedProjectService _importedProjectService;

        public ProjectUpdateExportFactory(ITokenRepository tokenRepository, IImportedCustomerService importedCustomerService,
            IImportedProjectService importedProjectService)
        {
            _tokenRepository = tokenRepository;
            _importedCustomerService = importedCustomerService;
            _importedProjectService = importedProjectService;
        }

        public ExternalSyncObjectType ExternalSyncObjectType => ExternalSyncObjectType.ExportProject;

        public bool AppliesTo(IExternalSyncModelResult model)
        {
            // This is the complement of the create factory's test, so an ExportProject model goes
            // to this provider only when IsUpdate() returns true.
            return model.ObjectType == ExternalSyncObjectType &&
                   model.IsUpdate();
        }

        public IVismaEEkonomiExportProvider Create(ExportSyncConfig config)
        {
            // Built fresh on each call from the config's identity and API base URLs, client
            // credentials and company id.
            var tokenManager = new TokenManager(config.IdentityBaseUrl, config.CompanyId, _tokenRepository);
            var vismaEEkonomiRepository = new VismaEEkonomiRepository(config.BaseUrl, tokenManager, config.ClientId, config.ClientSecret);
            // The arguments follow the constructor's order, with the customer service before the
            // project service.
            return new ProjectUpdateExport(vismaEEkonomiRepository, _importedCustomerService, _importedProjectService, config);
        }
    }
}
