/*
 * Reads the voucher-import settings from a generic ExternalSyncConfig. This includes a
 * comma-separated list of account numbers to exclude, taken from the fifth parameter. Resync and
 * FetchFrom work as they do for suppliers: a completed status means no start date.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.Extensions.String.ToInt;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Vouchers
{
    public class ImportVouchersConfig : IImportVouchersConfig
    {

        private readonly ExternalSyncConfig _config;

        public int CompanyId => _config.Company ?? throw new NullReferenceException("Company is null");

        public string BaseUrl => _config.Parameter1;

        public string ClientId => _config.Parameter2;

        public string ClientSecret => _config.Parameter3;

        public string IdentityBaseUrl => _config.Parameter4;

        /// <summary>
        /// The list is parsed again on every read, because the property calls GetExcludedAccounts
        /// each time.
        /// </summary>
        public IEnumerable<int> ExcludedAccounts => GetExcludedAccounts(_config.Parameter5);

        public bool Resync => _config.Status == (int)SyncStatus.Genomfört;

        public DateTime? FetchFrom => Resync ? null : _config.Sync;

        public ImportVouchersConfig(ExternalSyncConfig config)
        {
            _config = config;
        }

        private IEnumerable<int> GetExcludedAccounts(string input)
        {
            // A null or empty parameter means no accounts are excluded.
            if (string.IsNullOrEmpty(input))
                return Enumerable.Empty<int>();

            // All whitespace is removed before splitting, so "1910, 1930" becomes "1910,1930" and
            // yields 1910 and 1930. Pieces that ToNullableInt turns into null are dropped.
            return Regex.Replace(input, @"\s+", "")
                .Split(',')
                .ToList()
                .Select(x => x.ToNullableInt())
                .Where(x => x != null)
                .Select(x => x.Value);

        }
    }
}
