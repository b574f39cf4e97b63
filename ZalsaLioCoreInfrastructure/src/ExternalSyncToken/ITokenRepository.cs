/*
 * Stores tokens given as strings and reads them back typed; one GetToken overload also takes a
 * function that gives a token's lifetime.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.ExternalSyncToken
{
    public interface ITokenRepository
    {
        void AddToken(ITokenDto dto);

        ITokenDtoResult<TToken> GetToken<TToken>(IGetTokenDto dto, Func<TToken, TimeSpan> getLifetime);

        ITokenDtoResult<TToken> GetToken<TToken>(IGetTokenDto dto);
    }
}
