/*
 * Downloads one file, or every file in a directory listing, from an FTP server and hands each file
 * to FileSaver. Run chooses the mode from whether the configured path ends in a slash. Each file
 * takes its own request, and every request gets the SSL setting through a shared options delegate.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.FileDownload
{
    public class FtpDownload : BaseExternalSync
    {
        private readonly FileDownloadConfig _config;
        private readonly FileSaver _fileSaver;
        private readonly Action<FtpWebRequest> _options;

        public FtpDownload(FileDownloadConfig config, FileSaver fileSaver)
        {
            _config = config;
            _fileSaver = fileSaver;
            // The delegate reads _config.EnableSsl each time a request is made, not once here.
            _options = ftp => { ftp.EnableSsl = _config.EnableSsl; };
        }

        public override IExternalSyncResult Run()
        {
            if (_config.Uri.AbsolutePath.EndsWith("/"))
            {
                ProcessFtpDirectory(_config.Uri);
            }
            else
            {
                ProcessFtpFile(_config.Uri);
            }

            // Any failure throws out of Run, so reaching this line always reports changes, even
            // for an empty directory.
            return CompletedWithChanges();
        }

        private void ProcessFtpFile(Uri uri)
        {
            var fileData = DownloadFtpData(uri);
            var fileName = Path.GetFileName(uri.AbsoluteUri);
            _fileSaver.SaveFile(fileName, fileData);
        }

        private void ProcessFtpDirectory(Uri uri)
        {
            foreach (var fileName in ListFtpDirectory(uri))
            {
                ProcessFtpFile(new Uri(uri.AbsoluteUri + fileName));
            }
        }

        private byte[] DownloadFtpData(Uri uri)
        {
            var ftp = (FtpWebRequest)WebRequest.Create(uri);
            ftp.Method = WebRequestMethods.Ftp.DownloadFile;
            _options(ftp);
            var response = (FtpWebResponse)ftp.GetResponse();

            using (var memoryStream = new MemoryStream())
            {
                // A null response stream results in an empty array instead of an exception.
                response.GetResponseStream()?.CopyTo(memoryStream);

                response.Close();

                return memoryStream.ToArray();
            }
        }

        private IEnumerable<string> ListFtpDirectory(Uri uri)
        {
            string[] fileList;

            //Create an FTP request
            var ftp = (FtpWebRequest)WebRequest.Create(uri);
            ftp.Method = WebRequestMethods.Ftp.ListDirectory;
            _options(ftp);

            //Get the response
            using (var response = (FtpWebResponse)ftp.GetResponse())
            {
                using (var streamReader = new StreamReader(response.GetResponseStream()))
                {
                    //Read the entire stream
                    var files = streamReader.ReadToEnd();

                    // Each CRLF-separated line of the listing is taken as one entry name, and
                    // blank lines are dropped.
                    fileList = files.Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
                }
            }

            return fileList.ToList();
        }
    }
}
