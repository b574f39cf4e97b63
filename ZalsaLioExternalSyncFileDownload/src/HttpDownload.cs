/*
 * Downloads the single file at the configured URI with WebClient and passes it to FileSaver under
 * the last segment of the URI path.
 */
using System.IO;
using System.Net;
using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.FileDownload
{
    public class HttpDownload : BaseExternalSync
    {
        private readonly FileDownloadConfig _config;
        private readonly FileSaver _fileSaver;

        public HttpDownload(FileDownloadConfig config, FileSaver fileSaver)
        {
            _config = config;
            _fileSaver = fileSaver;
        }

        public override IExternalSyncResult Run()
        {
            var webClient = new WebClient();

            var fileData = webClient.DownloadData(_config.Uri);
            var httpFileName = Path.GetFileName(_config.Uri.AbsoluteUri);

            _fileSaver.SaveFile(httpFileName, fileData);

            return CompletedWithChanges();
        }
    }
}
