/*
 * Derives supplier invoice import settings from the stored sync config, taking the fetch start
 * date from GetDate.GetFetchFrom with the resync flag.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.BL.Import.SupplierInvoices;

public class ImportSupplierInvoicesConfig : AuthenticationConfiguration
{
    private readonly ExternalSyncConfig _config;

    public ImportSupplierInvoicesConfig(ExternalSyncConfig config) 
        : base(config)
    {
        _config = config;
    }

    public int CompanyId => _config.Company ?? int.MinValue;
    
    public bool Resync => _config.Status is 2;

    public DateTime? FetchFrom => GetDate.GetFetchFrom(Resync, _config);
}
