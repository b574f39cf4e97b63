/*
 * Carries one pending phone call: id, target number, callback URL and earliest execution time, as
 * UnsentPhoneCallRepository fills it.
 */
namespace ZalsaLio.Infrastructure.UnsentPhoneCall;

using System;
using Core.Infrastructure.UnsentPhoneCall;

public class UnsentPhoneCallDtoResult : IUnsentPhoneCallDtoResult
{
    public int Id { get; set; }

    public string? To { get; set; } 

    public string? CallbackUrl { get; set; }

    public DateTime? ExecuteAfter { get; set; }
}
