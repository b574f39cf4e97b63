/*
 * Exposes one write, UpdateExecuted, taking an ISentPhoneCallDto and returning nothing.
 */
namespace ZalsaLio.Core.Infrastructure.SentPhoneCall;

public interface ISentPhoneCallRepository
{
    void UpdateExecuted(ISentPhoneCallDto sentPhoneCallDto);
}
