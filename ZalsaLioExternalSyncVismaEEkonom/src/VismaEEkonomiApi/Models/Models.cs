/*
 * Carries authentication data. TokenDto is an immutable token record whose four values are fixed
 * by its constructor. RefreshToken mirrors the JSON reply of a token endpoint, and its snake_case
 * property names match the field names, so a deserializer fills them without attributes. Nothing
 * here converts one type into the other.
 */
using Newtonsoft.Json;
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Enums;
using System;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models
{
    public class TokenDto : ITokenDto
    {
        public int CompanyId { get; }
        public string ExternalSystem { get; }
        public DateTime? Expires { get; }
        public string Token { get; }

        public TokenDto(int companyId, string externalSystem, DateTime? expires, string token)
        {
            CompanyId = companyId;
            ExternalSystem = externalSystem;
            Expires = expires;
            Token = token;
        }
    }

    public class RefreshToken
    {
        public string id_token { get; set; }
        public string access_token { get; set; }
        public string refresh_token { get; set; }
        public string token_type { get; set; }
        public int expires_in { get; set; }
    }
}
