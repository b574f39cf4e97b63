/*
 * Returns a typed token with an optional expiry; the out modifier makes it covariant in TToken.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.ExternalSyncToken
{
    public interface ITokenDtoResult<out TToken>
    {
        DateTime? Expires { get; }
        TToken Token { get; }
    }
}
