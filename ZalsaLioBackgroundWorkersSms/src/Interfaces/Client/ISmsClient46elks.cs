/*
 * The two send operations; in SmsClient46elks each task yields null when the send failed.
 */
using System.Threading.Tasks;
using ZalsaLio.BackgroundWorkers.Sms.Interfaces.Dtos;

namespace ZalsaLio.BackgroundWorkers.Sms.Interfaces.Client
{
    public interface ISmsClient46elks
    {
        Task<ISendSmsDtoResult> SendSmsOneWay(ISendSmsOneWayDto sms);
        Task<ISendSmsDtoResult> SendSmsTwoWay(ISendSmsTwoWayDto sms);
    }
}
