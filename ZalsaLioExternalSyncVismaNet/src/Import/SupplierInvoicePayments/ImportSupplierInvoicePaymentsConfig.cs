/*
 * Supplies the payment import's company id, resync flag and FetchFrom time from
 * ExternalSyncConfig, passing a fixed start date to the config's FetchFrom. Every property reads
 * the underlying config anew on each access.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
namespace ZalsaLio.ExternalSync.VismaNet.Import.SupplierInvoicePayments;

public class ImportSupplierInvoicePaymentsConfig : AuthenticationConfiguration
{
    private readonly ExternalSyncConfig _config;
    private readonly DateTime _hardCodedStartDateForImport;

    public ImportSupplierInvoicePaymentsConfig(ExternalSyncConfig config) : base(config)
    {
        _config = config;
        _hardCodedStartDateForImport = new DateTime(2020, 1, 1);
    }

    public int CompanyId => _config.Company();

    public bool Resync => _config.IsResync();

    public DateTime? FetchFrom => _config.FetchFrom(_hardCodedStartDateForImport);
}
