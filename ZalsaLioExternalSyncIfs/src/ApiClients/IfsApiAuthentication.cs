using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using ZalsaLio.Infrastructure.ApiClient;
using ZalsaLio.Infrastructure.ApiClient.Authentication;
using ZalsaLio.ExternalSync.Ifs.ApiClients.Auth;
using ZalsaLio.ExternalSync.Ifs.ApiClients.Auth.Models;

namespace ZalsaLio.ExternalSync.Ifs.ApiClients
{
    /// <summary>
    /// The settings the token request needs; IfsSyncConfig implements it.
    /// </summary>
    public interface IIfsApiConfiguration
    {
        string AuthUrl { get; }
        string ClientId { get; }
        string ClientSecret { get; }
    }

    /// <summary>
    /// IFS Cloud openid connect client credential flow authentication, the token is requested
    /// from AuthUrl + protocol/openid-connect/token with the service account of the customer realm.
    ///
    /// The token is shared between calls
    /// </summary>
    public sealed class IfsApiAuthentication : IApiAuthentication
    {
        private readonly IIfsAuthenticationApiClient _api;
        private readonly IIfsApiConfiguration _config;
        private readonly Func<DateTime> _utcNow;
        /// <summary>
        /// Volatile so a token written inside the lock is visible to threads that read it on the
        /// fast path without the lock.
        /// </summary>
        private volatile AccessToken _token;

        /// <summary>
        /// The token is renewed this far ahead of its actual expiry so requests in flight don't carry a stale one
        /// </summary>
        public static readonly TimeSpan ExpirationMargin = TimeSpan.FromMinutes(1);

        /// <summary>
        /// Uses the system UTC clock. The other overload accepts any clock.
        /// </summary>
        public IfsApiAuthentication(IIfsAuthenticationApiClient api, IIfsApiConfiguration config) : this(api, config, () => DateTime.UtcNow) { }

        public IfsApiAuthentication(IIfsAuthenticationApiClient api, IIfsApiConfiguration config, Func<DateTime> utcNow)
        {
            _api = api ?? throw new ArgumentNullException(nameof(api));
            _config = config ?? throw new ArgumentNullException(nameof(config));
            _utcNow = utcNow ?? throw new ArgumentNullException(nameof(utcNow));
        }

        public async Task Authenticate(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            var token = await GetAccessToken(cancellationToken).ConfigureAwait(false);
            request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", token);
        }

        /// <summary>
        /// A valid cached token is returned without taking the lock; only a missing or nearly
        /// expired token goes to the token endpoint.
        /// </summary>
        public async Task<string> GetAccessToken(CancellationToken cancellationToken)
        {
            var existing = _token;
            if (IsValid(existing))
                return existing.Value;

            // Syncs with the same AuthUrl and ClientId share one lock key, even across separate
            // authentication instances.
            var key = "ifs:" + _config.AuthUrl + ":" + _config.ClientId;
            return await ApiAuthenticationLock.Run(key, async () =>
            {
                // Another request may have renewed the token while this one waited for the lock
                var current = _token;
                if (IsValid(current))
                    return current.Value;

                var issued = await FetchAccessToken(cancellationToken).ConfigureAwait(false);
                // Stored before returning, so callers queued on the lock find it valid and skip
                // their own request.
                _token = issued;
                return issued.Value;
            }, cancellationToken).ConfigureAwait(false);
        }

        private bool IsValid(AccessToken token)
        {
            // With expires_in 300 and a one-minute margin, a token counts as valid for about 240
            // seconds after it is fetched.
            return token != null && token.ExpiresAt > _utcNow() + ExpirationMargin;
        }

        private async Task<AccessToken> FetchAccessToken(CancellationToken cancellationToken)
        {
            // 'expires_in' is measured from the moment the token is issued, which can't be later than this
            var issuedAt = _utcNow();
            var token = await _api.GetClientCredentialsToken(_config.ClientId, _config.ClientSecret, cancellationToken).ConfigureAwait(false);
            // An expires_in of 0 or less yields a token that is already invalid, so every call
            // requests a new one.
            return new AccessToken(token.AccessToken, issuedAt.AddSeconds(token.ExpiresIn));
        }

        private sealed class AccessToken
        {
            public AccessToken(string value, DateTime expiresAt)
            {
                Value = value;
                ExpiresAt = expiresAt;
            }

            public string Value { get; }
            public DateTime ExpiresAt { get; }
        }
    }
}
