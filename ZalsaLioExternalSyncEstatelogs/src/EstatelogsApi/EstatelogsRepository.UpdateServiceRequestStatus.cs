using Melroro.Tools.RestApi.Exceptions;
using Melroro.Tools.RestApi.RequestTypes;
using ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.UpdateServiceRequestStatus;

namespace ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi
{
    public partial class EstatelogsRepository
    {
        /// <summary>
        /// Posts the status (with minutes when set) as a new status update of the request named by ExternalReference.
        /// </summary>
        public void UpdateServiceRequestStatus(IUpdateServiceRequestStatusDto statusDto)
        {
            var path = $"service-requests/{statusDto.ExternalReference}/status-updates/";
            try
            {
                PostData<UpdateServiceRequestStatusDtoResult>(new PostObjectRequest(path, _authorization, CreateUpdateServiceRequestStatusData(statusDto)));
            }
            catch (RequestException ex)
            {
                throw new EstatelogsException(path, ex);
            }
        }
    }
}
