using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.Zenvatra.Interfaces
{
    /// <summary>
    /// Interface defining the edi with article import config.
    /// </summary>
    public interface IEdiWithArticleImportConfig : IExternalSyncConfig
    {
        string Folder { get; }
        /// <summary>
        /// A note is accepted only when its customer number equals this, ignoring case.
        /// </summary>
        string CustomerNumber { get; }
        bool SkipArticleUnitMatch { get; }
        string KlarPrisApiKey { get; }
        string KlarPrisToken { get; }
        string KlarPrisUrl { get; }
        int SyncId { get; }        
    }
}
