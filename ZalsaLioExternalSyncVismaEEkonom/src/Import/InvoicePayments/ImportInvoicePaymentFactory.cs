/*
 * Matches invoice-payment sync configs and builds one ImportInvoicePayment job per config. A
 * TokenManager made from the identity URL, company and shared token store feeds a
 * VismaEEkonomiRepository made from the API URL and client credentials. The job also gets the
 * injected payment service and the wrapped config.
 */
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.ImportedInvoicePayment;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.InvoicePayments;

public class ImportInvoicePaymentFactory : IExternalSyncFactory
{
    private readonly IImportedInvoicePaymentService _service;
    /// <summary>
    /// Token store handed to every TokenManager this factory builds; it is separate from the
    /// per-job VismaEEkonomiRepository.
    /// </summary>
    private readonly ITokenRepository _repository;

    public ImportInvoicePaymentFactory(IImportedInvoicePaymentService service, ITokenRepository repository)
    {
        _service = service;
        _repository = repository;
    }

    /// <summary>
    /// Picked only for configs whose ResourceType is 280.
    /// </summary>
    public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
    {
        return externalSyncConfig.ResourceType == (int)ExternalSyncType.ImportVismaeEkonomiV2SInvoicePayment;
    }

    /// <summary>
    /// Builds the token manager and repository from this config's parameters. Null-forgiving
    /// operators leave a missing parameter unchecked.
    /// </summary>
    public IExternalSync Create(ExternalSyncConfig syncConfig)
    {
        var config = new ImportInvoicePaymentConfig(syncConfig);

        // Reading CompanyId throws when the config has no company, so Create fails before any
        // repository is built.
        var tokenManager = new TokenManager(config.IdentityBaseUrl!, config.CompanyId, _repository, "");

        var repository = new VismaEEkonomiRepository(config.BaseUrl!, tokenManager, config.ClientId!,
            config.ClientSecret!);

        // The wrapped config's Resync and FetchFrom set the import window.
        return new ImportInvoicePayment(repository, _service, config);
    }
}
