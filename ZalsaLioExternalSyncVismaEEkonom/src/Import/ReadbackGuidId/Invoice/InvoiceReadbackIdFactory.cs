/*
 * Selects and builds the readback provider for invoices. It claims readbacks whose object type is
 * Invoice and, for each readback config, creates an InvoiceReadback with the shared pre-invoice
 * service, token repository and external sync repository.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Infrastructure.ExternalSync;
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.Services.PreInvoice;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.ReadbackGuidId.Invoice;

public class InvoiceReadbackIdFactory : IReadbackFactory
{
    private readonly IPreInvoiceService _service;
    private readonly ITokenRepository _tokenRepository;
    private readonly IExternalSyncRepository _externalSyncRepository;

    public InvoiceReadbackIdFactory(IPreInvoiceService service, ITokenRepository tokenRepository, IExternalSyncRepository externalSyncRepository)
    {
        _service = service;
        _tokenRepository = tokenRepository;
        _externalSyncRepository = externalSyncRepository;
    }

    public bool AppliesTo(ExternalSyncReadBack readback)
    {
        return readback.ObjectType == ExternalSyncObjectType.Invoice;
    }

    public IReadbackProvider Create(ReadbackConfig config)
    {
        // A new provider is made per call, so each one carries its own config.
        return new InvoiceReadback(_externalSyncRepository, _service, _tokenRepository, config);
    }
}
