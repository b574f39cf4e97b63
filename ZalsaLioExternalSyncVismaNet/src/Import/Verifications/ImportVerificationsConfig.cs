/*
 * Carries the verification import settings taken from an ExternalSyncConfig: company, resync flag,
 * fetch start, excluded accounts, segment ids, the end of the resync period walk, and the
 * batch-number ranges to exclude. The ranges are parsed once at construction, while the other
 * values are read from the wrapped config on each access.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.VismaNet.Import.Verifications
{
    public class ImportVerificationsConfig : AuthenticationConfiguration
    {
        private readonly ExternalSyncConfig _config;
        
        private readonly DateTime _hardCodedStartDateForImport;

        /// <summary>
        /// Filled once in the constructor and only read afterwards by IsVerificationExcluded.
        /// </summary>
        private readonly Range<int>[] _verificationRanges;

        /// <summary>
        /// Used only for resync.
        /// </summary>
        public DateTime FetchToDate
        {
            // Defaults to the first day of the month that is current at construction, so a resync
            // walks only periods that start before the current month; the setter can move that
            // end.
            get;
            set;
        } = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1);

        public ImportVerificationsConfig(ExternalSyncConfig config) : base(config)
        {
            _config = config;
            // A fixed start date, given to _config.FetchFrom in the FetchFrom property.
            _hardCodedStartDateForImport = new DateTime(2020, 1, 1);
            // Parameter6 holds ';'-separated ranges such as "100-199;500-500". With
            // ignoreExceptions set, malformed entries are dropped silently, and a null or empty
            // value gives no ranges, so nothing is excluded.
            _verificationRanges = Range<int>.ParseList(config.Parameter6, true);
        }

        public int CompanyId
        {
            get { return _config.Company(); }
        }

        public bool Resync
        {
            get { return _config.IsResync(); }
        }

        public DateTime? FetchFrom
        {
            get
            {
                return _config.FetchFrom(_hardCodedStartDateForImport);
            }
        }

        /// <summary>
        /// Read from the wrapped config again on each access, which in the import loop means once
        /// per transaction line.
        /// </summary>
        public IEnumerable<string> ExcludedAccounts
        {
            get
            {
                return _config.ExcludedAccounts();
            }
        }

        /// <summary>
        /// The segment ids are read from the wrapped config and exposed for the code that maps
        /// voucher lines.
        /// </summary>
        public int ProjectSegmentId
        {
            get
            {
                return _config.ProjectNumberSegmentId();
            }
        }

        public int ProfitCenterSegmentId
        {
            get
            {
                return _config.ProfitCenterSegmentId();
            }
        }

        /// <summary>
        /// Returns true when the batch number lies in any range, with both bounds inclusive. With
        /// "100-199;500-500", 150 and 500 are excluded and 200 is not.
        /// </summary>
        public bool IsVerificationExcluded(int verification)
        {
            foreach (var range in _verificationRanges)
            {
                if (range.Contains(verification)) return true;
            }
            return false;
        }
    }
}
