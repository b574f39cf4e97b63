/*
 * Supplies CustomerCreateExport for models of the Customer object type. Each Create call builds a
 * fresh TokenManager and VismaEEkonomiRepository from the given config's identity URL, base URL
 * and client credentials. The token and imported-customer services are injected once and shared by
 * every export it creates.
 */
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.ImportedCustomer;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Customers;

public class CustomerCreateExportFactory : IVismaEEkonomiExportFactory
{
    public ExternalSyncObjectType ExternalSyncObjectType => ExternalSyncObjectType.Customer;

    private readonly ITokenRepository _tokenRepository;
    private readonly IImportedCustomerService _importedCustomerService;

    public CustomerCreateExportFactory(ITokenRepository tokenRepository,
        IImportedCustomerService importedCustomerService)
    {
        _tokenRepository = tokenRepository;
        _importedCustomerService = importedCustomerService;
    }

    public bool AppliesTo(IExternalSyncModelResult model)
    {
        // True only when the model's object type equals Customer.
        return model.ObjectType == ExternalSyncObjectType;
    }

    public IVismaEEkonomiExportProvider Create(ExportSyncConfig config)
    {
        // The token manager is keyed by the config's company id and shares the injected token
        // repository.
        var tokenService = new TokenManager(config.IdentityBaseUrl, config.CompanyId, _tokenRepository);
        var repository = new VismaEEkonomiRepository(config.BaseUrl, tokenService, config.ClientId, config.ClientSecret);

        return new CustomerCreateExport(repository, _importedCustomerService, config);
    }
}
