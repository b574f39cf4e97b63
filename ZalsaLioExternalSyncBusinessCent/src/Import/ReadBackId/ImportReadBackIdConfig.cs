/*
 * Reads the read-back import settings from an ExternalSyncConfig and computes each property when
 * it is read.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.Authentication;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.ReadBackId;

public class ImportReadBackIdConfig : AuthenticationConfiguration
{
    private readonly ExternalSyncConfig _config;
        
    public ImportReadBackIdConfig(ExternalSyncConfig config) : base(config)
    {
        _config = config;
    }
        
    public int CompanyId => _config.Company ?? throw new NullReferenceException("Company is null");
    /// <summary>
    /// Resync moves the lookup window in ImportReadBackId from 24 hours before FetchFrom to the
    /// draft's creation time.
    /// </summary>
    public bool Resync => _config.Status == (int)ExternalSyncStatus.Resync;
    public DateTime FetchFrom => DateTimeHandler.SetFetchFrom(_config);
    /// <summary>
    /// Url is the base for invoice lookups and UploadUrl is the base for the attachments endpoint.
    /// Each throws NullReferenceException when its parameter is null.
    /// </summary>
    public string Url => _config.Parameter1 ?? throw new NullReferenceException("Parameter1 is null");
    public string UploadUrl => _config.Parameter9 ?? throw new NullReferenceException("Parameter9 is null");
}
