/*
 * Contract for chunked external sync deletion and the current time of day.
 */
using System;

namespace ZalsaLio.BackgroundWorkers.CleanExternalSync
{
    public interface ICleanExternalSyncsService
    {
        void DeleteExternalSyncs(int chunkSize);
        TimeSpan GetCurrentTime();
    }
}
