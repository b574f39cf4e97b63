/*
 * Holds a sent SMS Id, Response text and Executed time for ISentSmsRepository.UpdateExecuted.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.SentSms;

public interface ISentSmsDto
{
    int Id { get; }
    string Response { get; }
    DateTime Executed { get; }
}
