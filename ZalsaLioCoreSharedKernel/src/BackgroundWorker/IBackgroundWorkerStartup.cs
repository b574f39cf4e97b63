/*
 * Single entry point, StartAll, which takes no arguments and returns nothing.
 */
namespace ZalsaLio.Core.SharedKernel.BackgroundWorker
{
    public interface IBackgroundWorkerStartup
    {
        void StartAll();
    }
}
