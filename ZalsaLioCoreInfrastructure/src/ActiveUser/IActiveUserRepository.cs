/*
 * Declares an asynchronous read of active-user counts, each result pairing an optional company id
 * and count with a required timestamp.
 */
using System;
using System.Threading.Tasks;

namespace ZalsaLio.Core.Infrastructure.ActiveUser
{
    public interface IActiveUserRepository
    {
        Task<IActiveUsersDtoResult> GetActiveUsers();
    }

    public interface IActiveUsersDtoResult
    {
        int? CompanyId { get; }

        int? ActiveUsers { get; }

        DateTime Timestamp { get; }
    }
}
