using Microsoft.Extensions.Logging;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.PrilaTra.Imports
{
    public class ImportCustomersSync : BaseExternalSync
    {
        private readonly ILogger<ImportCustomersSync> _logger;
        private readonly ImportCustomersConfig _config;
        private readonly IPrilaTraApiClient _api;

        public ImportCustomersSync(ILogger<ImportCustomersSync> logger, ImportCustomersConfig config, IPrilaTraApiClient api)
        {
            _logger = logger;
            _config = config;
            _api = api;
        }

        /// <summary>
        /// GetAwaiter().GetResult() rethrows the original exception rather than an
        /// AggregateException, so the catch logs and serialises it directly into an Error result
        /// instead of letting it escape.
        /// </summary>
        public override IExternalSyncResult Run()
        {
            try
            {
                var ml = new MessageLogger("MicrosoftEntra.UsersSync");
                var result = false;

                using (var section = ml.Section("Import Customers"))
                {
                    // result starts false and is OR-ed, so further sections can be added and the
                    // run reports true if any of them did.
                    result |= ImportCustomers(section).GetAwaiter().GetResult();
                }

                var message = ml.Format();
                _logger.LogInformation("{message}", message);
                return Completed(result);
            }
            catch (Exception ex)
            {
                var json = ex.ToMelroroJsonSafe(true);
                _logger.LogError(ex, "MicrosoftEntra.UsersSync: An error occured: {message}\n{json}", ex.Message, json);
                return Error(json);
            }
        }

        private async Task<bool> ImportCustomers(MessageLogger ml, CancellationToken cancellationToken = default)
        {
            var customers = await _api.GetCustomers();

            return false;
        }
    }
}
