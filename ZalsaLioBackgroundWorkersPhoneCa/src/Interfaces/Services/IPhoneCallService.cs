/*
 * Contract for one pass that sends every due unsent call.
 */
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.PhoneCall.Interfaces.Services
{
    public interface IPhoneCallService
    {
        Task SendPhoneCallAsync();
    }
}
