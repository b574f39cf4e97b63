/*
 * Declares the single write UpdateExecuted, taking an ISentSmsDto and returning nothing.
 */
namespace ZalsaLio.Core.Infrastructure.SentSms;

public interface ISentSmsRepository
{
    void UpdateExecuted(ISentSmsDto sentSmsDto);
}
