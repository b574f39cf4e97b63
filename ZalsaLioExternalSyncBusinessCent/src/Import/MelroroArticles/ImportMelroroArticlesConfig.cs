/*
 * Reads the article import settings out of an ExternalSyncConfig and computes each value when it
 * is read.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.Authentication;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.MelroroArticles;

public class ImportMelroroArticlesConfig : AuthenticationConfiguration
{
    private readonly ExternalSyncConfig _config;
        
    public ImportMelroroArticlesConfig(ExternalSyncConfig config) : base(config)
    {
        _config = config;
    }
        
    /// <summary>
    /// CompanyId and Url throw NullReferenceException when Company or Parameter1 is null, at the
    /// moment they are read and not at construction.
    /// </summary>
    public int CompanyId => _config.Company ?? throw new NullReferenceException("Company is null");
    public bool Resync => _config.Status == (int)ExternalSyncStatus.Resync;
    public DateTime FetchFrom => DateTimeHandler.SetFetchFrom(_config);
    public string Url => _config.Parameter1 ?? throw new NullReferenceException("Parameter1 is null");
}
