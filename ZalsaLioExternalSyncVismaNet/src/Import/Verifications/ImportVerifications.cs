/*
 * Imports journal transactions from the Visma.net v2/journaltransaction endpoint as imported
 * vouchers, one per transaction line. A resync deletes the company's vouchers, then fetches by
 * financial period, one month at a time, from the fetch start up to FetchToDate. A normal run
 * fetches once by last-modified date, clamped to roughly the last six months. Each fetch skips
 * transactions whose batch number falls in an excluded range and lines whose account is excluded,
 * and imports the rest with the project-segment parser.
 */
using Newtonsoft.Json.Linq;
using ZalsaLio.Core.Services.ImportedVoucher;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;
using System.Linq;

namespace ZalsaLio.ExternalSync.VismaNet.Import.Verifications
{
    public class ImportVerifications : BaseExternalSync
    {
        private readonly ImportVerificationsConfig _config;
        private readonly IVismaNetApiClient _client;
        private readonly IImportedVoucherService _service;
        private readonly IProjectSegmentsParser _projectSegmentsParser;

        public ImportVerifications(ImportVerificationsConfig config, IVismaNetApiClient client,
            IImportedVoucherService service, IProjectSegmentsParser projectSegmentsParser)
        {
            _config = config;
            _client = client;
            _service = service;
            _projectSegmentsParser = projectSegmentsParser;
        }

        public override IExternalSyncResult Run()
        {
            if (_config.Resync)
            {
                _service.DeleteAll(_config.CompanyId);
            }

            const string url = "v2/journaltransaction";
            var endpoint = new Endpoint(_config.Url, url);
            var hasImported = false;

            // Resync is checked a second time because it also chooses the fetch mode: by financial
            // period for a full rebuild, by last-modified date otherwise.
            if (_config.Resync)
            {
                endpoint.FinancialPeriod = _config.FetchFrom;
                // The do-while fetches the first period even when it is already at or past
                // FetchToDate, and FetchFrom must have a value because .Value is read after that
                // first fetch. Example: starting on the 15th with FetchToDate on the 1st three
                // months later, the 15th of the first three months is fetched, and the next 15th
                // is not before FetchToDate, which ends the loop.
                do
                {
                    // The |= keeps the result true once any month imported a line.
                    hasImported |= FetchAndImportVerifications(endpoint);

                    endpoint.FinancialPeriod = endpoint.FinancialPeriod.Value.AddMonths(1);
                }
                while (endpoint.FinancialPeriod.Value < _config.FetchToDate);
            }
            else {
                // Only this branch uses LastModified, and FinancialPeriod stays unset here.
                endpoint.LastModified = DateWithinVismasAcceptedRange(_config);
                hasImported = FetchAndImportVerifications(endpoint);
            }
            
            return Completed(hasImported);
        }

        /// <summary>
        /// Lists one page setting of the endpoint and imports the lines that pass both exclusion
        /// checks. It returns true if at least one line was imported.
        /// </summary>
        private bool FetchAndImportVerifications(Endpoint endpoint)
        {
            var response = _client.List<Verification>(endpoint);

            bool hasImported = false;
            foreach (var verification in response.Result)
            {

                // Blank batch numbers are never excluded. A non-blank one must parse as an
                // integer, because int.Parse throws otherwise and the exception leaves Run.
                if (!string.IsNullOrWhiteSpace(verification.BatchNumber) && _config.IsVerificationExcluded(int.Parse(verification.BatchNumber)))
                {
                    continue;
                }

                foreach (var verificationLine in verification.JournalTransactionLines)
                {
                    // An account is excluded only by an exact string match of the line's account
                    // number against the configured list.
                    if (_config.ExcludedAccounts.Contains(verificationLine.AccountNumber))
                    {
                        continue;
                    }

                    _service.Import(new ImportVerificationsModel(_config, _projectSegmentsParser, verification, verificationLine));

                    hasImported = true;
                }
            }

            return hasImported;
        }
        /// <summary>
        /// Keeps the last-modified filter no earlier than six months back plus one day, measured
        /// from the local current time. For example, on the 20th of a month the least date is the
        /// 21st six months earlier. A null or older FetchFrom is replaced by that date, and a later
        /// one is used as given.
        /// </summary>
        private static System.DateTime DateWithinVismasAcceptedRange(ImportVerificationsConfig config)
        {
            var leastDate = System.DateTime.Now.AddMonths(-6).AddDays(1);

            if (config.FetchFrom == null || config.FetchFrom < leastDate)
            {
                return leastDate;
            }

            return config.FetchFrom.Value;
        }
    }
}
