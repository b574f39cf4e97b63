/*
 * Result that reports whether a readback finished. Completed is set by the constructor but can
 * still be written afterwards.
 */
namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    public class ExternalSyncReadbackIdResult : IExternalSyncReadbackIdResult
    {
        public bool Completed { get; set; }
        
        public ExternalSyncReadbackIdResult(bool completed)
        {
            Completed = completed;
        }
    }
}
