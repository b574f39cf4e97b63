using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.MailParser.Imports.Workorder
{
    /// <summary>
    /// Parameter1 the mail address whose mails are read, Parameter2 the pattern, Parameter3 the default project,
    /// Parameter4 the developer's address for rejections, Parameter5/6 a pattern replaced in the mail text before
    /// parsing and its replacement, Parameter7 text appended to the mail text, Parameter8-10 the product API
    /// (url, user, password) that gets the mails' attachments on the work orders.
    /// </summary>
    public class WorkorderImportConfig : BaseExternalSyncConfig, IWorkorderImportConfig
    {
        private readonly ExternalSyncConfig _syncConfig;
        private readonly ISystemOptions _systemOptions;

        public WorkorderImportConfig(ExternalSyncConfig syncConfig, ISystemOptions systemOptions) : base(syncConfig)
        {
            _syncConfig = syncConfig;
            _systemOptions = systemOptions;
        }

        public string MailAddress => _syncConfig.Parameter1;
        public string Pattern => _syncConfig.Parameter2;
        public string ProjectNumber => _syncConfig.Parameter3;
        public string DeveloperMail => _syncConfig.Parameter4;
        public string PreProcessPattern => _syncConfig.Parameter5;
        public string PreProccessReplaceWith => _syncConfig.Parameter6 ?? "";
        public string AppendToMail => _syncConfig.Parameter7 ?? "";
        public string ValbeTraUrl => _syncConfig.Parameter8;
        public string ValbeTraUsername => _syncConfig.Parameter9;
        public string ValbeTraPassword => _syncConfig.Parameter10;
        public string SystemId => _systemOptions.SystemId;
        public int SyncId => _syncConfig.Id;
    }
}
