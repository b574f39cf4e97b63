/*
 * Reads SMS rows not yet sent from SQL Server into UnsentSmsDtoResult objects, opening a fresh
 * Entities context from the configured connection string on each call.
 */
namespace ZalsaLio.Infrastructure.UnsentSms;

using System.Collections.Generic;
using System.Linq;
using Core.Infrastructure.UnsentSms;
using Core.SharedKernel.Configuration;
using EntityFramework;

public class UnsentSmsRepository : IUnsentSmsRepository
{
    private readonly ISystemOptions _systemOptions;

    public UnsentSmsRepository(ISystemOptions systemOptions)
    {
        _systemOptions = systemOptions;
    }

    public IEnumerable<IUnsentSmsDtoResult> GetUnsentSmsMessages()
    {
        using var entities = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString!);
        // Keeps rows with no execution time and a non-empty number and message. ToList
        // materialises them before the context is disposed. int_sms_type is cast straight to
        // SmsType, so an integer with no matching member still comes through as an unnamed enum
        // value.
        return entities.sms
            .Where(x => x.tim_sms_executed == null && x.str_sms_number != "" && x.str_sms_message != "")
            .Select(x => new UnsentSmsDtoResult
            {
                Id = x.int_sms_id,
                From = x.str_sms_from,
                To = x.str_sms_number,
                Message = x.str_sms_message,
                Type = (Core.Types.Enums.SmsType)x.int_sms_type,
                ReplyUrl = x.str_callbackurl,
            })
            .ToList();
    }
}
