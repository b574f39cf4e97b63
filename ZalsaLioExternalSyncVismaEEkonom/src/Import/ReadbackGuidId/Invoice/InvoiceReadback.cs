/*
 * Links a sent invoice back to its local pre-invoice. Given a readback holding the draft's GUID,
 * it asks the API for the invoice created from that draft. When that invoice has a number, it
 * stores the number as the pre-invoice's document number. The result reports whether that link was
 * made.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.Core.Infrastructure.ExternalSync;
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.PreInvoice;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.ReadbackGuidId.Invoice;

public class InvoiceReadback : IReadbackProvider
{
    private readonly IExternalSyncRepository _externalSyncRepository;
    private readonly IPreInvoiceService _preInvoiceService;
    private readonly ITokenRepository _tokenRepository;
    private readonly IReadbackConfig _config;

    public InvoiceReadback(IExternalSyncRepository externalSyncRepository, IPreInvoiceService preInvoiceService, ITokenRepository tokenRepository, IReadbackConfig config)
    {
        _externalSyncRepository = externalSyncRepository;
        _preInvoiceService = preInvoiceService;
        _tokenRepository = tokenRepository;
        _config = config;
    }

    public IExternalSyncReadbackIdResult Execute(ExternalSyncReadBack readback)
    {
        // A missing readback or GUID returns an unlinked result before any token or API work.
        if (readback?.GuidId == null) return new ExternalSyncReadbackIdResult(false);

        var linked = false;

        // The token manager and API repository are built fresh on each Execute from the readback
        // config.
        var tokenManager = new TokenManager(_config.IdentityBaseUrl, _config.CompanyId, _tokenRepository);
        var repository = new VismaEEkonomiRepository(_config.BaseUrl, tokenManager, _config.ClientId, _config.ClientSecret);

        var invoice = repository.GetInvoiceCreatedFromDraftId(readback.GuidId.Value);

        if (invoice != null)
        {
            if (invoice.InvoiceNumber != null)
            {
                // The invoice number becomes the model's DocumentNumber, and WriteBackId,
                // converted to int, becomes its InvoiceId.
                _preInvoiceService.UpdateDocumentNumber(new UpdateDocumentNumberModel(invoice.InvoiceNumber.Value, readback.WriteBackId.ToInt()));
                linked = true;
            }
        }

        return new ExternalSyncReadbackIdResult(linked);
    }
}
