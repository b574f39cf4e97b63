/*
 * Runs one IFS customer import. Resync reads all customers, while a delta reads those modified
 * since FetchFrom. The customers are mapped to external customers and passed to the importer for
 * the configured company. Run blocks on the async import, collects timing lines in a message log
 * section and returns a completed or error result. Any exception becomes an error result instead
 * of propagating.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.CustomerImport;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types;
using ZalsaLio.ExternalSync.Ifs.ApiClients.Main;
using ZalsaLio.ExternalSync.Ifs.ApiClients.Main.Models;

namespace ZalsaLio.ExternalSync.Ifs.Import
{
    /// <summary>
    /// Imports the customers of an Ifs company into the customer table using the customer importer.
    ///
    /// Resync reads every customer of CustomerHandling.svc/CustomerInfoSet, otherwise the customers
    /// modified since FetchFrom are read through the quick report of the configuration
    /// </summary>
    public class IfsCustomerSync : BaseExternalSync
    {
        public const string ExternalSystem = "Ifs";

        private readonly ILogger<IfsCustomerSync> _logger;
        private readonly IfsCustomerConfig _config;
        private readonly IIfsMainApiClient _api;
        private readonly ICustomerImporter _importer;

        public IfsCustomerSync(ILogger<IfsCustomerSync> logger, IfsCustomerConfig config, IIfsMainApiClient api, ICustomerImporter importer)
        {
            _logger = logger;
            _config = config;
            _api = api;
            _importer = importer;
        }

        public override IExternalSyncResult Run()
        {
            try
            {
                // The lines added inside the section are written as one information log once the
                // import ends.
                MessageLogger ml = new("Ifs.CustomerSync");

                var ok = false;
                var section = _config.Resync
                    ? $"Resync"
                    : $"Modified since {_config.FetchFrom:yyyy-MM-dd HH:mm:ss}";

                // Run is synchronous, so it blocks the calling thread until the import finishes.
                using (var sectionLog = ml.Section(section))
                    ok = ImportCustomers(sectionLog, CancellationToken.None).GetAwaiter().GetResult();

                var message = ml.Format();
                _logger.LogInformation("{message}", message);

                // Completed is also returned when ok is false, after an empty delta.
                return Completed(ok, options => options.SyncTimeFromRunStart());
            }
            catch (Exception x)
            {
                // The exception is serialized once and used both in the log entry and in the error
                // result.
                var json = x.ToMelroroJsonSafe(true);
                _logger.LogError(x, "Ifs.CustomerSync: An error occured: {message}\n{json}", x.Message, json);
                return Error(json);
            }
        }

        private async Task<bool> ImportCustomers(MessageLogger ml, CancellationToken cancellationToken)
        {
            var stopwatch = Stopwatch.StartNew();

            List<IfsCustomerModel> customers;
            if (_config.Resync)
            { customers = await _api.GetCustomers(cancellationToken).ConfigureAwait(false); }
            else
            { customers = await _api.GetCustomersModifiedSince(_config.QuickReportId, _config.FetchFrom, cancellationToken).ConfigureAwait(false); }

            // The elapsed time is shown as hh:mm:ss, e.g. 00:01:05 for 65 seconds.
            ml.Add($"Read from IFS: {customers.Count} in {stopwatch.Elapsed:hh\\:mm\\:ss}");

            if (customers.Count == 0)
            {
                // A resync of zero customers would deactivate all customers of the company
                if (_config.Resync)
                    throw new System.InvalidOperationException("IFS returned no customers. The resync did not deactivate any customer.");
                // An empty delta ends here without calling the importer.
                return false;
            }

            // The restart makes the second timing line cover only mapping and import.
            stopwatch.Restart();
            // Rows with a blank customer id are dropped, so the importer can get fewer customers
            // than were read.
            var companyCustomers = ToExternalCustomers(customers);
            var result = await _importer.Import(_config.CompanyId, companyCustomers, _config.Resync, cancellationToken).ConfigureAwait(false);
            ml.Add($"{result} in {stopwatch.Elapsed:hh\\:mm\\:ss}");

            return true;
        }

        /// <summary>
        /// Maps IFS customers onto external customers, rows without a customer id are skipped
        /// </summary>
        public static List<ExternalCustomer> ToExternalCustomers(IEnumerable<IfsCustomerModel> customers)
        {
            return customers
                .Where(c => !string.IsNullOrWhiteSpace(c.CustomerId))
                .Select(ToExternalCustomer)
                .ToList();
        }

        public static ExternalCustomer ToExternalCustomer(IfsCustomerModel customer)
        {
            // CustomerId becomes No and AssociationNo becomes CorporateNo; e.g. CustomerId 1001
            // with AssociationNo 000000-0000 gives No 1001 and CorporateNo 000000-0000.
            return new ExternalCustomer
            {
                No = customer.CustomerId,
                Name = customer.Name,
                CorporateNo = customer.AssociationNo,
                CustomerCategory = customer.CustomerCategory
            };
        }
    }
}
