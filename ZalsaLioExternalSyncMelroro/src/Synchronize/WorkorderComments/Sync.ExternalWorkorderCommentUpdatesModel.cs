/*
 * Filter for reading internal comment updates: company, external system name and the time to fetch
 * from, all read from config on access.
 */
using ZalsaLio.Core.Services.Workorder;
using System;

namespace ZalsaLio.ExternalSync.Melroro.Synchronize.WorkorderComments
{
    public class ExternalWorkorderCommentUpdatesModel : IExternalWorkorderCommentUpdatesModel
    {
        private readonly ISynchronizeMelroroWorkorderCommentsConfig _config;
        public int CompanyId => _config.CompanyId;
        public string ExternalSystem => _config.ExternalSystemName;
        /// <summary>
        /// The config's FetchFrom is a plain DateTime, so this value is never null.
        /// </summary>
        public DateTime? FetchFrom => _config.FetchFrom;

        public ExternalWorkorderCommentUpdatesModel(ISynchronizeMelroroWorkorderCommentsConfig config)
        {
            _config = config;
        }
    }
}
