/*
 * A queued phone call with id, destination, callback URL and an optional ExecuteAfter time. All
 * four members are settable.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.UnsentPhoneCall;

public interface IUnsentPhoneCallDtoResult
{
    int Id { get; set; }
    string To { get; set; }
    string CallbackUrl { get; set; }
    DateTime? ExecuteAfter { get; set; }
}
