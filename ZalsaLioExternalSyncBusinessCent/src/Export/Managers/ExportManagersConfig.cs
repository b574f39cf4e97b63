/*
 * Reads the company id and base URL for the salesperson export from the sync configuration. Each
 * property throws NullReferenceException when its source value is null, at the moment it is read
 * rather than at construction.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.BusinessCentral.Authentication;

namespace ZalsaLio.ExternalSync.BusinessCentral.Export.Managers;

public class ExportManagersConfig : AuthenticationConfiguration
{
    private readonly ExternalSyncConfig _config;

    public ExportManagersConfig(ExternalSyncConfig config)
        : base(config)
    {
        _config = config;
    }

    public int CompanyId =>
        _config.Company
        ?? throw new NullReferenceException(
            "Company is null"
        );

    public string Url => _config.Parameter1 ?? throw new NullReferenceException("Parameter1 is null");
}
