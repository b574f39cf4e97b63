/*
 * Holds the supplier invoice import's settings from ExternalSyncConfig: company id, resync flag,
 * FetchFrom time with a fixed start date, and the id of the sub-account segment that
 * ImportSupplierInvoices reads to find each line's project value.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
namespace ZalsaLio.ExternalSync.VismaNet.Import.SupplierInvoices;

public class ImportSupplierInvoicesConfig : AuthenticationConfiguration
{
    private readonly ExternalSyncConfig _config;
    private readonly DateTime _hardCodedStartDateForImport;

    public ImportSupplierInvoicesConfig(ExternalSyncConfig config) : base(config)
    {
        _config = config;
        _hardCodedStartDateForImport = new DateTime(2020, 1, 1);
    }

    public int CompanyId => _config.Company();

    public bool Resync => _config.IsResync();

    public DateTime? FetchFrom => _config.FetchFrom(_hardCodedStartDateForImport);

    public int ProjectNumberSegmentId=>_config.ProjectNumberSegmentId();
}
