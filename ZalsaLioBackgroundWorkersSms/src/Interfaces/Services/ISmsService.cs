/*
 * Sends pending SMS messages; SendSmsWorker calls this in an endless loop.
 */
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.Sms.Interfaces.Services
{
    public interface ISmsService
    {
        Task SendSmsAsync();
    }
}
