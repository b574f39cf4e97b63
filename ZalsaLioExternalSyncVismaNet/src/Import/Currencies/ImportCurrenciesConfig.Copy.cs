/*
 * Exposes the currency import's settings from ExternalSyncConfig: company id, resync flag and the
 * FetchFrom time, which is computed by passing a fixed start date to the config's FetchFrom. Each
 * property reads the underlying config anew on every access.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
namespace ZalsaLio.ExternalSync.VismaNet.Import.Currencies;

public class ImportCurrenciesConfig : AuthenticationConfiguration
{
    private readonly ExternalSyncConfig _config;
    private readonly DateTime _hardCodedStartDateForImport;

    public ImportCurrenciesConfig(ExternalSyncConfig config) : base(config)
    {
        _config = config;
        _hardCodedStartDateForImport = new DateTime(2020, 1, 1);
    }

    public int CompanyId => _config.Company();

    public bool Resync => _config.IsResync();

    public DateTime? FetchFrom => _config.FetchFrom(_hardCodedStartDateForImport);
}
