/*
 * Reads the voucher import settings from a sync config. A missing company becomes int.MinValue, a
 * ManualSync status marks a resync, and FetchFrom comes from GetDate.GetFetchFrom.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BL.Import.Vouchers;

public class ImportVouchersConfig : AuthenticationConfiguration
{
    private readonly ExternalSyncConfig _config;
    public ImportVouchersConfig(ExternalSyncConfig config) : base(config)
    {
        _config = config;
    }
    public int CompanyId => _config.Company ?? int.MinValue;
    public bool Resync => _config.Status == (int)ExternalSyncStatus.ManualSync;
    public DateTime? FetchFrom => GetDate.GetFetchFrom(Resync, _config);
    /// <summary>
    /// Parameter4 is parsed again on each read of this property.
    /// </summary>
    public IEnumerable<string> ExcludedAccounts => GetExcludedAccounts(_config.Parameter4);

    /// <summary>
    /// Strips all whitespace, splits on commas and semicolons, and drops empty pieces: " 3010,
    /// 3011;;2640" gives 3010, 3011 and 2640. Null or empty input gives no accounts.
    /// </summary>
    private static IEnumerable<string> GetExcludedAccounts(string input)
    {
        if (string.IsNullOrEmpty(input)) return Enumerable.Empty<string>();
        
        return
            Regex.Replace(input, @"\s+", "")
                .Split([',', ';'])
                .ToList()
                .Where(x => !string.IsNullOrEmpty(x));
    }
}
