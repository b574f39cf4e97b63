/*
 * Loads phone calls not yet executed from SQL Server into UnsentPhoneCallDtoResult objects. Each
 * call opens its own Entities context from the configured connection string and disposes it when
 * the method returns.
 */
namespace ZalsaLio.Infrastructure.UnsentPhoneCall;

using System.Collections.Generic;
using System.Linq;
using Core.Infrastructure.UnsentPhoneCall;
using Core.SharedKernel.Configuration;
using EntityFramework;

public class UnsentPhoneCallRepository : IUnsentPhoneCallRepository
{
    private readonly ISystemOptions _systemOptions;

    public UnsentPhoneCallRepository(ISystemOptions systemOptions)
    {
        _systemOptions = systemOptions;
    }

    public IEnumerable<IUnsentPhoneCallDtoResult> GetUnsentPhoneCalls()
    {
        using var entities = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString!);
        // ToList runs the query before the using disposes the context. ExecuteAfter is returned
        // but not filtered on, so calls scheduled for later are included.
        return entities.phonecall
            .Where(x => x.time_executed == null && x.str_number != "")
            .Select(x => new UnsentPhoneCallDtoResult
            {
                Id = x.id,
                To = x.str_number,
                CallbackUrl = x.str_callbackurl,
                ExecuteAfter = x.time_executeafter,
            })
            .ToList();
    }
}
