/*
 * Reads back supplier invoices. The factory is selected for the SupplierInvoice type and passes
 * its repository factory and supplier invoice service to each new provider. The provider queries
 * the "dr" database for rlf rows whose ref4 equals the external sync id. For each fnr found, it
 * marks the local supplier invoice as Completed and stores that number.
 */
using System.Data;
using System.Linq;
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId.Interfaces;
using ZalsaLio.ExternalSync.BriljantAsp.Interfaces;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId.Providers;

public class ReadBackSupplierInvoiceFactory : IBriljantAspReadbackFactory
{
    private readonly IBriljantAspRepositoryFactory _briljantAspRepositoryFactory;
    private readonly ISupplierInvoiceService _supplierInvoiceService;

    public ReadBackSupplierInvoiceFactory(IBriljantAspRepositoryFactory briljantAspRepositoryFactory, ISupplierInvoiceService supplierInvoiceService)
    {
        _briljantAspRepositoryFactory = briljantAspRepositoryFactory;
        _supplierInvoiceService = supplierInvoiceService;
    }

    public bool AppliesTo(ExternalSyncObjectType externalSyncObjectType)
    {
        return externalSyncObjectType == ExternalSyncObjectType.SupplierInvoice;
    }

    public IBriljantAspReadbackProvider Create()
    {
        return new ReadBackSupplierInvoice(_briljantAspRepositoryFactory, _supplierInvoiceService);
    }
}

public class ReadBackSupplierInvoice : IBriljantAspReadbackProvider
{
    private readonly IBriljantAspRepositoryFactory _briljantAspRepositoryFactory;
    private readonly ISupplierInvoiceService _supplierInvoiceService;

    public ReadBackSupplierInvoice(IBriljantAspRepositoryFactory briljantAspRepositoryFactory, ISupplierInvoiceService supplierInvoiceService)
    {
        _briljantAspRepositoryFactory = briljantAspRepositoryFactory;
        _supplierInvoiceService = supplierInvoiceService;
    }

    public bool Run(ExternalSyncReadBack readBack, BriljantAspReadBackIdConfig config)
    {
        var briljantAspRepository = _briljantAspRepositoryFactory.Create(config.SoapEndpoint, config.SoapUsername, config.SoapPassword, config.ClientId);

        // ExternalSyncId is an int, so it is formatted into the SQL text as plain digits. The
        // column is aliased to r so the row lookup below can use that name.
        var sql = $"select fnr as r from rlf where ref4 = '{readBack.ExternalSyncId}'";
        var response = briljantAspRepository.GetDataTable("dr", sql);
        // Cast<int> unboxes each cell, so a value that is not a boxed int, such as DBNull or a
        // long, throws InvalidCastException.
        var documentNumbers = response.Rows.Cast<DataRow>().Select(rs => rs["r"]).Cast<int>().ToList();

        // If WriteBackId is not an integer, both updates are skipped, but the run still returns
        // true when rows were found.
        foreach (var documentNumber in documentNumbers)
            if (int.TryParse(readBack.WriteBackId, out var id))
            {
                // For each number, the status is set before the document number is stored.
                _supplierInvoiceService.UpdateStatus(new UpdateStatusModel(id, SupplierInvoiceStatus.Completed));
                _supplierInvoiceService.UpdateDocumentNumber(new UpdateDocumentNumber(id, documentNumber));
            }

        return documentNumbers.Any();
    }
}
