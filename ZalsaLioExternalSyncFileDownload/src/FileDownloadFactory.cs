/*
 * Selects the file-download sync for matching configs and builds one FileSaver that is shared by
 * whichever FTP or HTTP downloader is created.
 */
using System;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.FileDownload
{
    public class FileDownloadFactory : IExternalSyncFactory
    {
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig)
        {
            return externalSyncConfig.ResourceType == (int)ExternalSyncType.FileDownload;
        }

        public IExternalSync Create(ExternalSyncConfig syncConfig)
        {
            var config = new FileDownloadConfig(syncConfig);
            var fileSaver = new FileSaver(config);

            // Any scheme other than "ftp", including https, goes to HttpDownload.
            return config.Uri.Scheme == "ftp"
                ? (IExternalSync)new FtpDownload(config, fileSaver)
                : new HttpDownload(config, fileSaver);
        }
    }
}
