/*
 * Gives the article import the company id and the fetch-from date from an external sync config,
 * with a fixed start date set in the constructor passed to FetchFrom as its fallback.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.VismaNet.Import.MelroroArticles;

public class ImportMelroroArticlesConfig : AuthenticationConfiguration
{
    public int CompanyId => _config.Company();
    public DateTime? FetchFrom => _config.FetchFrom(_hardCodedStartDateForImport);

    private readonly ExternalSyncConfig _config;
    private readonly DateTime _hardCodedStartDateForImport;

    public ImportMelroroArticlesConfig(ExternalSyncConfig config) : base(config)
    {
        _config = config;
        _hardCodedStartDateForImport = new DateTime(2020, 1, 1);
    }
}
