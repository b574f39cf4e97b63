/*
 * Wraps an IUpdateServiceRequestStatusDto and exposes only its status and message. Each access
 * reads through to the wrapped object instead of copying values at construction.
 */
using ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.UpdateServiceRequestStatus;

namespace ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.UpdateServiceRequestStatus
{
    public class UpdateServiceRequestStatusDto
    {
        private readonly IUpdateServiceRequestStatusDto _statusDto;

        public string Status => _statusDto.Status;
        public string Message => _statusDto.Message;

        public UpdateServiceRequestStatusDto(IUpdateServiceRequestStatusDto statusDto)
        {
            _statusDto = statusDto;
        }
    }
}
