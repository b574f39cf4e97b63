/*
 * Maps the numbered parameters of a stored sync config onto named settings, recomputing each one
 * on every read so it always reflects the wrapped config.
 */
#nullable enable

using ZalsaLio.Core.Types.__ExternalSync;
using System;

namespace ZalsaLio.ExternalSync.Estatelogs.Exports.UpdateServiceRequestStatus
{
    public class UpdateServiceRequestConfig : IUpdateServiceRequestConfig
    {

        public const int DEFAULT_ARTICLE_CATEGORY = 101;
        private readonly ExternalSyncConfig _syncConfig;

        public UpdateServiceRequestConfig(ExternalSyncConfig syncConfig)
        {
            _syncConfig = syncConfig;
        }

        public string BaseUrl => _syncConfig.Parameter1;
        public string Token => _syncConfig.Parameter2;
        public int Company => _syncConfig.Company.GetValueOrDefault();
        /// <summary>
        /// With status ReportedToNext, fetching starts at Created, which may be null. Otherwise it
        /// starts at the last Sync time, then Created, and falls back to DateTime.MinValue when
        /// both are null.
        /// </summary>
        public DateTime? FetchFrom => _syncConfig.Status == (int)ZalsaLio.Core.Types.Enums.ExternalSyncStatus.ReportedToNext 
            ? _syncConfig.Created : _syncConfig.Sync ?? _syncConfig.Created.GetValueOrDefault();
        /// <summary>
        /// Only the exact text "1" turns this on; "true" or " 1" leave it off.
        /// </summary>
        public bool UpdateTime => _syncConfig.Parameter3 == "1";
        public int? ArticleCategory => GetArticleCategory(_syncConfig.Parameter4);
        public string ExternalSystem => string.IsNullOrEmpty(_syncConfig.Parameter5) ? Constants.Configuration.SYNC_STSTEM_NAME : _syncConfig.Parameter5;

        /// <summary>
        /// Any input that does not parse as an int, including null or empty, gives 101; "7" gives
        /// 7.
        /// </summary>
        private int? GetArticleCategory(string input)
        {
            
            if (int.TryParse(input, out int result))
            {
                return result;
            }
            else
            {
                return DEFAULT_ARTICLE_CATEGORY;
            }
        }
    }
}
