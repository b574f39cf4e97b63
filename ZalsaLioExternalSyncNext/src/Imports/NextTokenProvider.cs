using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Text.Json;
using System.Threading.Tasks;
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;

namespace ZalsaLio.ExternalSync.Next.Imports
{
    /// <summary>
    /// A Next access token never expires, and the one-time API key that buys it is spent by that, so the token is kept in
    /// external_sync_token (company, "Next") and asked for (POST {Url}/token) only while none is stored.
    /// </summary>
    public class NextTokenProvider
    {
        private readonly NextSyncConfig _config;
        private readonly ITokenRepository _tokenRepository;

        public NextTokenProvider(NextSyncConfig config, ITokenRepository tokenRepository)
        {
            _config = config;
            _tokenRepository = tokenRepository;
        }

        public async Task<string> GetToken(string password)
        {
            var key = new TokenModel { CompanyId = _config.CompanyId, ExternalSystem = Configuration.SYNC_SYSTEM_NAME };
            try
            {
                return _tokenRepository.GetToken<string>(key).Token;
            }
            catch (Exception)
            {
                // The repository throws when no token is stored.
            }

            using (var client = new HttpClient())
            using (var response = await client.PostAsync(_config.Url + "/token", new FormUrlEncodedContent(new Dictionary<string, string>
                   {
                       { "grant_type", "password" }, { "username", _config.DatabaseNumber }, { "password", password },
                       { "scope", "" }, { "client_id", _config.ClientId }, { "client_secret", _config.ClientSecret }
                   })))
            {
                var body = await response.Content.ReadAsStringAsync();
                if (!response.IsSuccessStatusCode)
                    throw new HttpRequestException($"Next token request failed ({(int)response.StatusCode}): {body}");
                var token = JsonDocument.Parse(body).RootElement.GetProperty("access_token").GetString();
                _tokenRepository.AddToken(new TokenModel { CompanyId = key.CompanyId, ExternalSystem = key.ExternalSystem, Token = JsonSerializer.Serialize(token) });
                return token;
            }
        }

        private class TokenModel : ITokenDto, IGetTokenDto
        {
            public int CompanyId { get; set; }
            public string ExternalSystem { get; set; }
            public DateTime? Expires => null;
            public string Token { get; set; }
        }
    }
}
