/*
 * Contract for looking up speed limits for a batch of coordinates; the implementation uses the
 * meta setting's value as its SQL connection string.
 */
using ZalsaLio.Core.Services.SystemConfiguration;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.SpeedLimit.Api
{
    public interface ISpeedLimitApi
    {
        Task<IEnumerable<ISpeedLimitDtoResult>> GetSpeedLimitAsync(IMetaSettingModelResult metaSetting, IEnumerable<ICoordinateDto> coordinates);
    }
}
