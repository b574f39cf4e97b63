/*
 * Contract for placing one call; PhoneCallClient46elks returns null on failure, which
 * PhoneCallService checks.
 */
using ZalsaLio.BackgroundWorkers.PhoneCall.Interfaces.Dtos;
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.PhoneCall.Interfaces.Clients
{
    public interface IPhoneCallClient46elks
    {
        Task<ISendPhoneCallDtoResult> SendPhoneCallAsync(ISendPhoneCallDto call);
    }
}
