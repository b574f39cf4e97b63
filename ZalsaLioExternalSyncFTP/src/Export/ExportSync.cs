/*
 * Pushes matching files from a local folder to an FTP or SFTP server, then deletes each file
 * locally or moves it to a post-process location. Run picks the branch from the host prefix. Each
 * branch walks the top-level files of FromFolder, matches names against the wildcard predicate,
 * uploads each match and post-processes it before the next file. On the FTP branch a move is
 * local; on the SFTP branch it uploads a second copy to a remote folder and deletes the local
 * file. An exception on any file ends the loop, and later files stay where they are.
 */
namespace ZalsaLio.ExternalSync.FTP.Export
{
    using System;
    using System.IO;
    using System.Net;
    using System.Text.RegularExpressions;
    using Core.SharedKernel.ExternalSync;
    using Microsoft.Extensions.Logging;
    using Renci.SshNet;

    public class ExportSync : BaseExternalSync
    {
        private readonly ExportConfig _config;
        private readonly ILogger<ExportSync> _logger;

        public ExportSync(ExportConfig config, ILogger<ExportSync> logger)
        {
            _config = config;
            _logger = logger;
        }

        /// <summary>
        /// Reading FileTransferType parses the host each time and throws for an unknown prefix
        /// before any file is touched. The result is reported as completed with changes even when
        /// no file matched.
        /// </summary>
        public override IExternalSyncResult Run()
        {
            if (_config.FileTransferType == FileTransferType.Ftp)
            {
                ExportFtp();
            }

            if (_config.FileTransferType == FileTransferType.Sftp)
            {
                ExportSftp();
            }

            return CompletedWithChanges();
        }

        private void ExportFtp()
        {
            // Only files directly in FromFolder are listed. The full path is kept for reading and
            // post-processing, while the bare name is used for matching and for the remote name.
            foreach (var fileName in Directory.GetFiles(_config.FromFolder))
            {
                var file = Path.GetFileName(fileName);
                if (Regex.IsMatch(file, _config.Predicate.WildCardToRegular()))
                {
                    _logger.LogInformation($@"Ftp export - uploading file: {fileName}");
                    var client = new WebClient { Credentials = new NetworkCredential(_config.Username, _config.Password) };
                    var uploadFileName = _config.FromUrl + "/" + file;
                    client.UploadFile(uploadFileName, "STOR", fileName);
                    // Post-processing runs only after the upload call returns. A failed upload
                    // throws out of the loop, so that file stays in FromFolder.
                    PostProcessFtp(fileName, _config.PostProcessAction);
                }
            }
        }

        private void ExportSftp()
        {
            foreach (var fileName in Directory.GetFiles(_config.FromFolder))
            {
                var file = Path.GetFileName(fileName);
                if (Regex.IsMatch(file, _config.Predicate.WildCardToRegular()))
                {
                    var host = _config.Host.Substring(7);
                    // Each matching file gets its own connection, which is opened before the
                    // single upload and closed after it.
                    using (var sftp = new SftpClient(host, _config.Username, _config.Password))
                    {
                        sftp.Connect();
                        using (var localFile = File.OpenRead(fileName))
                        {
                            // The remote path is ToFolder joined with the file name, whereas the
                            // FTP branch builds on FromUrl.
                            sftp.UploadFile(localFile, _config.ToFolder + "/" + file);
                        }

                        sftp.Disconnect();
                    }

                    // Runs after this connection is disposed, and opens its own connection when it
                    // needs one.
                    PostProcessSftp(fileName, _config.PostProcessAction);
                }
            }
        }

        /// <summary>
        /// Handles the local file after an FTP upload. An empty name is only logged.
        /// </summary>
        private void PostProcessFtp(string fileName, FilePostProcessAction postProcessAction)
        {
            if (!string.IsNullOrEmpty(fileName))
            {
                switch (postProcessAction)
                {
                    case FilePostProcessAction.Move:
                        // The destination keeps the original file name inside FilePostProcessPath.
                        var filePostProcess = Path.Combine(_config.FilePostProcessPath, Path.GetFileName(fileName));

                        _logger.LogInformation($"Ftp export - Moving local file: {fileName} to: {filePostProcess}");

                        if (!Directory.Exists(_config.FilePostProcessPath))
                        {
                            Directory.CreateDirectory(_config.FilePostProcessPath);
                        }

                        // File.Move without overwrite fails when the destination exists, so an
                        // earlier file with the same name is removed first.
                        if (File.Exists(filePostProcess))
                        {
                            File.Delete(filePostProcess);
                        }

                        File.Move(fileName, filePostProcess);
                        break;

                    case FilePostProcessAction.Delete:
                        _logger.LogInformation("Ftp export - Deleting local file: " + fileName);
                        File.Delete(fileName);
                        break;

                    default:
                        throw new ArgumentOutOfRangeException(nameof(postProcessAction), postProcessAction, null);
                }
            }
            else
            {
                _logger.LogError("Ftp export - Filename invalid or not specified");
            }
        }

        /// <summary>
        /// After an SFTP upload, Move uploads the local file again into the remote
        /// FilePostProcessPath and then deletes it locally, while Delete removes only the local
        /// file. An empty name does nothing and is not logged.
        /// </summary>
        private void PostProcessSftp(string fileName, FilePostProcessAction postProcessAction)
        {
            var host = _config.Host.Substring(7);
            if (!string.IsNullOrEmpty(fileName))
            {
                switch (postProcessAction)
                {
                    case FilePostProcessAction.Move:
                        using (var sftp = new SftpClient(host, _config.Username, _config.Password))
                        {
                            sftp.Connect();
                            var filePostProcess = Path.Combine(_config.FilePostProcessPath, Path.GetFileName(fileName));

                            _logger.LogInformation($"Sftp export - Moving local file: {fileName} to remote: {filePostProcess}");

                            // The remote post-process folder is created on first use.
                            if (!sftp.Exists(_config.FilePostProcessPath))
                            {
                                sftp.CreateDirectory(_config.FilePostProcessPath);
                            }

                            // The stream declared with using var inside this block is disposed
                            // when the block ends. That releases the local file before the delete
                            // below.
                            if (File.Exists(fileName))
                            {
                                // ReSharper disable once UseStatementUsing
                                using var localFile = new FileStream(fileName, FileMode.Open);
                                sftp.UploadFile(localFile, filePostProcess);
                            }

                            if (File.Exists(fileName))
                            {
                                File.Delete(fileName);
                            }

                            sftp.Disconnect();
                        }

                        break;

                    case FilePostProcessAction.Delete:
                        _logger.LogInformation($"Sftp export - Deleting local file: {fileName}");
                        // The session opens and closes around a local delete, and no remote file
                        // is changed in this case.
                        using (var sftp = new SftpClient(host, _config.Username, _config.Password))
                        {
                            sftp.Connect();
                            File.Delete(fileName);
                            sftp.Disconnect();
                        }

                        break;
                }
            }
        }
    }
}
