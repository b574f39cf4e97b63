/*
 * Contract for an export job, whose whole run is started through Start.
 */
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.Service
{
    public interface IExportEnvironment
    {
        Task Start();
    }
}
