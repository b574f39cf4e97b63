/*
 * Reports the number of active users to an external metrics endpoint. SendStatistics reads the
 * current count from the repository and skips reporting when there is nothing to send. Otherwise
 * it builds an ActiveUsersRequest tagged with the configured system id and posts it as JSON with
 * Basic authentication. Errors from the HTTP call are logged and not rethrown.
 */
using System;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using ZalsaLio.Core.Infrastructure.ActiveUser;
using ZalsaLio.Core.SharedKernel.Configuration;

namespace ZalsaLio.Services.ActiveUser
{
    public class ActiveUserService : Core.Services.ActiveUser.IActiveUserService
    {
        private const string USERNAME = "<username>";
        private const string PASSWORD = "<password>";
        private static readonly string URI = ZalsaLio.Core.Types.OutsideHost.Url("https://metrics.example/api/metrics/users-logged-in");
        private readonly ISystemOptions _systemOptions;
        private readonly ILogger _logger;
        private readonly IActiveUserRepository _activeUserRepository;

        public ActiveUserService(ISystemOptions systemOptions, IActiveUserRepository activeUserRepository,
            ILogger<ActiveUserService> logger)
        {
            _systemOptions = systemOptions;
            _activeUserRepository = activeUserRepository;
            _logger = logger;
        }

        public async Task SendStatistics()
        {
            var result = await _activeUserRepository.GetActiveUsers();

            // A SystemId that is null or not an integer leaves systemId at 0. For example, "12"
            // gives 12 and "A1" gives 0.
            int.TryParse(_systemOptions.SystemId, out var systemId);

            // No request is sent when the repository returns nothing or reports a null or zero
            // count.
            if (result == null || result.ActiveUsers == null || result.ActiveUsers == 0) return;

            var request = new ActiveUsersRequest
            {
                SystemId = systemId,
                CompanyId = result.CompanyId,
                ActiveUsers = result.ActiveUsers ?? 0,
                Timestamp = result.Timestamp
            };

            await Post(request);
        }

        private async Task Post(ActiveUsersRequest request)
        {
            using var client = new HttpClient();
            // The header value is the Base64 of the ASCII text USERNAME and PASSWORD joined by a
            // colon, as the Basic scheme requires.
            client.DefaultRequestHeaders.Authorization =
                new System.Net.Http.Headers.AuthenticationHeaderValue("Basic",
                    Convert.ToBase64String(Encoding.ASCII.GetBytes($"{USERNAME}:{PASSWORD}")));

            var httpContent = new StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");

            try
            {
                await client.PostAsync(URI, httpContent);
            }
            catch (Exception e)
            {
                // Only the stack trace is logged and the exception is swallowed, so SendStatistics
                // still completes normally when the endpoint cannot be reached.
                _logger.LogError(e.StackTrace);
            }
        }
    }

    public class ActiveUsersRequest
    {
        public int SystemId { get; set; }
        public int? CompanyId { get; set; }
        public int ActiveUsers { get; set; }
        public DateTime Timestamp { get; set; }
    }
}
