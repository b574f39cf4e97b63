/*
 * Read-only values the client posts as the from, to, voice_start, whenhangup and timeout form
 * fields.
 */
namespace ZalsaLio.BackgroundWorkers.PhoneCall.Interfaces.Dtos
{
    public interface ISendPhoneCallDto
    {
        string From { get; }
        string To { get; }
        string VoiceStart { get; }
        string WhenHangup { get; }
        string TimeOut { get; }
    }
}
