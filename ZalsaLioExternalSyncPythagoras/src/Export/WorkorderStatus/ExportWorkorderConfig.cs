using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.Pythagoras.Export.WorkorderStatus
{
    /// <summary>
    ///     Config for this ExternalSync.
    /// </summary>
    public class ExportWorkorderConfig : BaseExternalSyncConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ExportWorkorderConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }

        /// <summary>
        ///     The Pythagoras API url.
        /// </summary>
        public string BaseUrl
        {
            get { return _syncConfig.Parameter1; }
        }


        /// <summary>
        ///     Pythagoras API key.
        /// </summary>
        public string ApiKey
        {
            get { return _syncConfig.Parameter2; }
        }


        /// <summary>
        ///     Pythagoras phase id where the errand get completed when the external links is "closed"
        /// </summary>
        public int? CompletePhaseId
        {
            // Null when Parameter3 is missing or not an integer, and errand completion is then
            // skipped.
            get { return int.TryParse(_syncConfig.Parameter3, out var x) ? x : (int?)null; }
        }


        /// <summary>
        ///     Pythagoras errand value type id where the description/comment is updated when the external links is "closed"
        /// </summary>
        public int? DescriptionValueTypeId
        {
            // Null when Parameter4 is missing or not an integer, and the description write-back is
            // then skipped.
            get { return int.TryParse(_syncConfig.Parameter4, out var x) ? x : (int?)null; }
        }
    }
}
