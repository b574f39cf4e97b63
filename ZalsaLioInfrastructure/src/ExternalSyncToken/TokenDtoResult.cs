/*
 * Immutable result that pairs a deserialised token with its expiry, both set once in the
 * constructor and exposed read-only.
 */
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using System;

namespace ZalsaLio.Infrastructure.ExternalSyncToken
{
    public class TokenDtoResult<TToken> : ITokenDtoResult<TToken>
    {
        public TokenDtoResult(TToken token, DateTime? expires)
        {
            Token = token;
            Expires = expires;

        }
        public DateTime? Expires { get; }
        public TToken Token { get; }
    }
}
