/*
 * Reads unsent phone calls. The method takes no filter arguments.
 */
using System.Collections.Generic;

namespace ZalsaLio.Core.Infrastructure.UnsentPhoneCall;

public interface IUnsentPhoneCallRepository
{
    IEnumerable<IUnsentPhoneCallDtoResult> GetUnsentPhoneCalls();
}
