/*
 * Reads back the document numbers Briljant holds for an exported record and writes them onto the
 * local pre-invoice named by WriteBackId. Each run builds its own repository from the config's
 * SOAP settings.
 */
using System;
using System.Linq;
using ZalsaLio.Core.Services.PreInvoice;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId.Interfaces;
using ZalsaLio.ExternalSync.BriljantAsp.Interfaces;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId.Providers;

public class ReadBackInvoice : IBriljantAspReadbackProvider
{
    private readonly IBriljantAspRepositoryFactory _briljantAspRepositoryFactory;
    private readonly IPreInvoiceService _preInvoiceService;

    public ReadBackInvoice(IBriljantAspRepositoryFactory briljantAspRepositoryFactory, IPreInvoiceService preInvoiceService)
    {
        _briljantAspRepositoryFactory = briljantAspRepositoryFactory;
        _preInvoiceService = preInvoiceService;
    }

    public bool Run(ExternalSyncReadBack readBack, BriljantAspReadBackIdConfig config)
    {
        var briljantAspRepository = _briljantAspRepositoryFactory.Create(config.SoapEndpoint, config.SoapUsername, config.SoapPassword, config.ClientId);
        // A null result is treated as empty, so the run then returns false.
        var documentNumbers = (briljantAspRepository.GetDocumentNumbers(readBack.ExternalSyncId) ?? Array.Empty<int>()).ToArray();

        // WriteBackId is parsed for each number. If it is not an integer, nothing is updated, but
        // the run still returns true when numbers were found. Several numbers are each sent to the
        // same id in order.
        foreach (var documentNumber in documentNumbers)
            if (int.TryParse(readBack.WriteBackId, out var id))
                _preInvoiceService.UpdateDocumentNumber(new ImportReadBackModel(id, documentNumber));

        return documentNumbers.Any();
    }
}
