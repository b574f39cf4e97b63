/*
 * Runs one background pass that asks a remote API to process trip geoshape rules and then speed
 * limits, logging both responses and the elapsed time as one information entry. Each Run first
 * reads a system id and a login hash from the SQL database and builds the service address from the
 * id, then gets an API client. The client is cached in an instance field and rebuilt once two
 * minutes have passed since it was made, so system values read in a later Run reach the client
 * only when it is rebuilt. Run catches any exception, logs it and returns false instead of
 * throwing.
 */
using Microsoft.Extensions.Logging;
using Melroro.ApiClient.Client;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types;
using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.GpsSummaryGeoshapeRuleInvoke
{
    public class TripsProcessGeoshapeRulesService : ITripsProcessGeoshapeRulesService
    {
        #region Constructors and Destructors
        public TripsProcessGeoshapeRulesService(
            ISystemOptions systemOptions, 
            IHttpClientFactory httpClientFactory,
            ILogger<TripsProcessGeoshapeRulesService> logger)
        {
            _systemOptions = systemOptions;
            _httpClientFactory = httpClientFactory;
            _logger = logger;
        }
        #endregion

        #region Public Methods and Operators
        /// <summary>
        /// Returns true only when both API steps finish without an exception; the StringBuilder
        /// gathers progress and responses so that the whole run, even a failed one, ends up in a
        /// single log entry.
        /// </summary>
        public async Task<bool> Run()
        {
            StringBuilder sb = new StringBuilder();

            Stopwatch watch = Stopwatch.StartNew();

            bool result = true;

            try
            {
                sb.AppendLine("TripsProcessGeoshapeRulesService");
                // Must come before GetApiClient, because CreateApiClient reads the _systemUri and
                // _systemHash values set here.
                await LoadSystemInfo();

                ValbeTraClient apiClient = this.GetApiClient(sb);

                ApiResponse<string> response = await apiClient.Trips.ProcessGeoshapeRules();
                response.ThrowIfFailed();

                sb.AppendLine("    ProcessGeoshapeRules Response:");
                sb.AppendLine(response.Response);                

                // Reached only if the geoshape step did not throw, so a failure there skips the
                // speed limit step.
                response = await apiClient.Trips.ProcessSpeedLimit();
                response.ThrowIfFailed();

                sb.AppendLine();
                sb.AppendLine("    ProcessSpeedLimit Response:");
                sb.AppendLine(response.Response);

            }
            catch (Exception ex)
            {
                string errorMessage = ex.ToMelroroJsonSafe(true);
                sb.AppendLine("ERROR!: \n" + errorMessage);
                _logger.LogError(ex,"TripsProcessGeoshapeRulesService: An error occurred\n" + errorMessage);

                result = false;
            }

            // Appended after the catch, so the duration is logged on success and on failure alike.
            sb.Append($"Total Duration: {watch.Elapsed}");

            _logger.LogInformation(sb.ToString());

            return result;
        }
        #endregion
        #region Methods
        /// <summary>
        /// On the first call _lastClientCreation is still DateTime.MinValue, so MinValue plus two
        /// minutes is already past and a client is created; later calls reuse that client until two
        /// minutes after its creation.
        /// </summary>
        private ValbeTraClient GetApiClient(StringBuilder sb)
        {
            // Recreate the API client two minutes after it was created
            if (_lastClientCreation.Add(ClientCreationInterval) <= DateTime.Now)
            {
                _valbeTraClient = null;
            }

            if (_valbeTraClient is null)
            {
                sb.AppendLine("    Creating API client ...");
                _valbeTraClient = CreateApiClient();
                _lastClientCreation = DateTime.Now;
            }

            return _valbeTraClient;
        }

        private async Task LoadSystemInfo(CancellationToken token = default)
        {
            // The connection is disposed when the method returns, after both queries have run on
            // it.
            using var sqlConnection = new SqlConnection(_systemOptions.DatabaseConnectionString);
            await sqlConnection.OpenAsync(token).ConfigureAwait(false);

            string systemId = await GetSystemId(sqlConnection, token);

            _systemHash = await GetSystemHash(sqlConnection, token);

            _systemUri = new Uri(ZalsaLio.Core.Types.OutsideHost.Url($"https://api.example/{systemId}/"));
        }

        private ValbeTraClient CreateApiClient()
        {
            // Sets the connection lease and idle time for this host to 120000 ms, matching the two
            // minutes after which GetApiClient rebuilds the client.
            ServicePoint servicePoint = ServicePointManager.FindServicePoint(_systemUri);
            servicePoint.ConnectionLeaseTimeout = (int)ClientCreationInterval.TotalMilliseconds;
            servicePoint.MaxIdleTime = (int)ClientCreationInterval.TotalMilliseconds;

            return ValbeTraClient.Create(
                _httpClientFactory,
                _systemUri, _systemHash,
                _logger);
        }

        private static async Task<string?> GetSystemId(SqlConnection connection, CancellationToken token = default)
        {
            using var sqlCommand = new SqlCommand("select str_value from meta_setting where str_property = 'systemid'", connection);
            object value = await sqlCommand.ExecuteScalarAsync(token).ConfigureAwait(false);

            // The null-coalescing throw means callers never receive null, even though the return
            // type allows it.
            return ValueToString(value) ?? throw new InvalidOperationException($"meta_setting 'systemid' is invalid: {value}");
        }

        private static async Task<string> GetSystemHash(SqlConnection connection, CancellationToken token = default)
        {
            using var sqlCommand = new SqlCommand("select str_quicklogin_hash from salesman where str_name = 'system'", connection);
            object value = await sqlCommand.ExecuteScalarAsync(token).ConfigureAwait(false);

            return ValueToString(value) ?? throw new InvalidOperationException($"System user 'system' has invalid str_quicklogin_hash: {value}");
        }

        /// <summary>
        /// Turns a scalar query result into trimmed text: null or DBNull give null, a string is
        /// trimmed as is, and any other value is converted first, so an int 42 becomes "42".
        /// </summary>
        private static string? ValueToString(object? value)
        {
            if (value is null or DBNull)
            {
                return null;
            }

            if (value is not string s)
            {
                return Convert.ToString(value)?.Trim();
            }

            return s.Trim();
        }
        #endregion

        #region Methods
        public DateTime Now()
        {
            return DateTime.Now;
        }

        public DateTime Today()
        {
            return DateTime.Today;
        }
        #endregion
        #region Fields
        /// <summary>
        /// Shared by the client rebuild check and the ServicePoint timeouts, so the two stay in
        /// step.
        /// </summary>
        private static TimeSpan ClientCreationInterval = TimeSpan.FromMinutes(2);

        private readonly ISystemOptions _systemOptions;
        private readonly IHttpClientFactory _httpClientFactory;
        private readonly ILogger<TripsProcessGeoshapeRulesService> _logger;

        private Uri _systemUri;
        private string _systemHash;

        private ValbeTraClient _valbeTraClient;
        private DateTime _lastClientCreation;
        #endregion
    }
}
