/*
 * Reads unsent SMS messages. The method takes no parameters.
 */
using System.Collections.Generic;

namespace ZalsaLio.Core.Infrastructure.UnsentSms;

public interface IUnsentSmsRepository
{
    IEnumerable<IUnsentSmsDtoResult> GetUnsentSmsMessages();
}
