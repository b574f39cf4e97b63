/*
 * Passes delete requests with their chunk size to the external sync repository and reports the
 * local time of day that sets the worker's deletion window.
 */
using ZalsaLio.Core.Infrastructure.ExternalSync;
using System;

namespace ZalsaLio.BackgroundWorkers.CleanExternalSync
{
    public class CleanExternalSyncsService : ICleanExternalSyncsService
    {
        private readonly IExternalSyncRepository _externalSyncRepository;

        public CleanExternalSyncsService(IExternalSyncRepository externalSyncRepository)
        {
            _externalSyncRepository = externalSyncRepository;
        }

        public void DeleteExternalSyncs(int chunkSize)
        {
            try
            {
                _externalSyncRepository.DeleteExternalSyncs(chunkSize);
            }
            catch (Exception ex)
            {
                // Any repository failure is rewrapped, with the original kept as the inner
                // exception.
                throw new Exception("Something went wrong while trying to delete external syncs from the database.", ex);
            }
        }

        public TimeSpan GetCurrentTime()
        {
            // Local server time, so the window follows the server's time zone.
            return DateTime.Now.TimeOfDay;
        }
    }
}
