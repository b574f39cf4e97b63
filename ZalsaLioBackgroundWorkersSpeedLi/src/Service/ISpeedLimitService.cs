/*
 * Contract for one pass that fills in speed limits for up to chunkSize coordinates, given the
 * lookup's connection setting.
 */
using ZalsaLio.Core.Services.SystemConfiguration;
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.SpeedLimit.Service
{
    public interface ISpeedLimitService
    {
        Task ProcessCoordinatesAsync(IMetaSettingModelResult connectionString, int chunkSize);
    }
}
