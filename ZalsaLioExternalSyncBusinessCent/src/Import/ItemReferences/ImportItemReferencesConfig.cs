/*
 * Exposes the item-reference import settings from the sync configuration. CompanyId and Url throw
 * NullReferenceException when their source is null, and Resync and FetchFrom are evaluated again
 * on every read rather than stored.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.Authentication;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.ItemReferences;

public class ImportItemReferencesConfig : AuthenticationConfiguration
{
    private readonly ExternalSyncConfig _config;

    public ImportItemReferencesConfig(ExternalSyncConfig config)
        : base(config)
    {
        _config = config;
    }

    public int CompanyId =>
        _config.Company ?? throw new NullReferenceException("Company is null");

    public bool Resync => _config.Status == (int)ExternalSyncStatus.Resync;

    public DateTime FetchFrom => DateTimeHandler.SetFetchFrom(_config);

    public string Url => _config.Parameter1 ?? throw new NullReferenceException("Parameter1 is null");
}
