/*
 * Settings for importing vouchers: the company id, API and identity URLs, client credentials,
 * accounts to exclude, a resync flag, and an optional time to fetch from.
 */
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Vouchers;

public interface IImportVouchersConfig
{
    int CompanyId { get; }
    string BaseUrl { get; }
    string ClientId { get; }
    string ClientSecret { get; }
    string IdentityBaseUrl { get; }
    IEnumerable<int> ExcludedAccounts { get; }
    bool Resync { get; }
    DateTime? FetchFrom { get; }
}
