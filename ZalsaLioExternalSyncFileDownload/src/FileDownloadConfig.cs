/*
 * Exposes the numbered parameters of an external sync configuration as typed download settings,
 * reading the wrapped config again on every property access.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.FileDownload
{
    public class FileDownloadConfig
    {
        private readonly ExternalSyncConfig _config;

        public FileDownloadConfig(ExternalSyncConfig config)
        {
            _config = config;
        }

        public string TargetPath => _config.Parameter1;
        public Uri Uri => new Uri(_config.Parameter2);
        public string ZipArchivePassword => _config.Parameter3;
        /// <summary>
        /// SSL is enabled only when the fourth parameter is exactly "1".
        /// </summary>
        public bool EnableSsl => _config.Parameter4 == "1";
    }
}
