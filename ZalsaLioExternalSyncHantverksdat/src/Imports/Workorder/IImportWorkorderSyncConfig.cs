/*
 * Settings contract for a work-order import: credentials, office, company, service URLs and the
 * fetch start time.
 */
using System;

namespace ZalsaLio.ExternalSync.Hantverksdata.Imports.Workorder
{
    public interface IImportWorkorderSyncConfig
    {
        string UserName { get; }
        string Password { get;  }
        string Office { get; }

        int Company { get; }
        string AuthUrl { get; }
        string BaseUrl { get; }

        DateTime FetchFrom { get; }
    }
}
