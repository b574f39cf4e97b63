/*
 * Settable reply fields from the provider; SentPhoneCallDtoAdapter serializes exactly these six
 * properties into the stored response data.
 */
namespace ZalsaLio.BackgroundWorkers.PhoneCall.Interfaces.Dtos
{
    public interface ISendPhoneCallDtoResult
    {
        string Id { get; set; }
        string Created { get; set; }
        string State { get; set; }
        string From { get; set; }
        string To { get; set; }
        string Direction { get; set; }
    }
}
