/*
 * Carries a sent call's Id, ResponseData and Executed time for
 * ISentPhoneCallRepository.UpdateExecuted.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.SentPhoneCall;

public interface ISentPhoneCallDto
{
    int Id { get; }
    string ResponseData { get; }
    DateTime Executed { get; }
}
