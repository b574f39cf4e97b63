/*
 * A token string to store for one company and external system, with an optional expiry.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.ExternalSyncToken
{
    public interface ITokenDto
    {
        int CompanyId { get; }

        string ExternalSystem { get; }

        DateTime? Expires { get; }

        string Token { get; }
    }
}
