/*
 * Pulls matching files from an FTP or SFTP server into a local folder, then optionally deletes
 * each remote file or moves it into a remote post-process folder. Run chooses the protocol from
 * the host prefix. The FTP path lists the remote folder by name, downloads each match with a
 * separate request and post-processes it before reading the next listing line. The SFTP path does
 * the same with one listing session plus separate sessions for every download and post-process
 * step. Downloads overwrite local files of the same name, and download failures are logged and
 * rethrown, which ends the run.
 */
namespace ZalsaLio.ExternalSync.FTP.Import
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Net;
    using System.Text.RegularExpressions;
    using Core.SharedKernel.ExternalSync;
    using Microsoft.Extensions.Logging;
    using Renci.SshNet;

    public class ImportSync : BaseExternalSync
    {
        private readonly ImportConfig _config;
        private readonly ILogger<ImportSync> _logger;

        public ImportSync(ImportConfig config, ILogger<ImportSync> logger)
        {
            _config = config;
            _logger = logger;
        }

        /// <summary>
        /// Same dispatch as the export: FileTransferType throws on an unknown host prefix, and the
        /// result is completed with changes whatever was downloaded.
        /// </summary>
        public override IExternalSyncResult Run()
        {
            if (_config.FileTransferType == FileTransferType.Ftp)
            {
                ImportFtp();
            }

            if (_config.FileTransferType == FileTransferType.Sftp)
            {
                ImportSftp();
            }

            return CompletedWithChanges();
        }

        private void ImportFtp()
        {
            // Asks for a plain name listing (NLST) of FromUrl, which is Host plus FromFolder.
            var request = (FtpWebRequest)WebRequest.Create(_config.FromUrl);
            request.Method = WebRequestMethods.Ftp.ListDirectory;
            request.Credentials = new NetworkCredential(_config.Username, _config.Password);
            var response = request.GetResponse();
            var streamReader = new StreamReader(response.GetResponseStream());
            var line = streamReader.ReadLine();
            // The loop stops at end of stream or at the first empty line.
            while (!string.IsNullOrEmpty(line))
            {
                // GetFileName strips any folder part the server puts in front of the listed name.
                var fileName = Path.GetFileName(line);
                if (Regex.IsMatch(fileName, _config.Predicate.WildCardToRegular()))
                {
                    var fileToDownload = _config.FromUrl + "/" + fileName;
                    _logger.LogError($@"FTP import - downloading file: {fileToDownload}");
                    DownloadFileFtp(fileToDownload, _config.ToFolder ?? string.Empty, _config.Username, _config.Password);
                    // Runs only when the download did not throw, so the remote copy is moved or
                    // deleted right after it was fetched.
                    PostProcessFtp(fileToDownload, _config.PostProcessAction);
                }

                line = streamReader.ReadLine();
            }

            // The listing response stays open while the downloads and post-process requests run,
            // and is closed only after the last line.
            streamReader.Close();
            response.Close();
        }

        /// <summary>
        /// One session lists FromFolder and stays open while each matching entry is downloaded and
        /// post-processed through separate sessions.
        /// </summary>
        private void ImportSftp()
        {
            var host = _config.Host.Substring(7);
            using (var sftp = new SftpClient(host, _config.Username, _config.Password))
            {
                sftp.Connect();
                var files = sftp.ListDirectory(_config.FromFolder);
                foreach (var file in files)
                {
                    // Matching uses the entry's bare name, while the full remote path is used for
                    // the download and for post-processing.
                    if (Regex.IsMatch(file.Name, _config.Predicate.WildCardToRegular()))
                    {
                        var fileToDownload = file.FullName;
                        _logger.LogError($@"SFTP import - downloading file: {fileToDownload}");
                        DownloadFileSftp(fileToDownload, _config.ToFolder ?? string.Empty, _config.Username, _config.Password);
                        PostProcessSftp(fileToDownload, _config.PostProcessAction);
                    }
                }

                sftp.Disconnect();
            }
        }

        /// <summary>
        /// Downloads one FTP URL into targetFolder under its own file name, creating the folder
        /// first if needed.
        /// </summary>
        private void DownloadFileFtp(string fileName, string targetFolder, string username, string password)
        {
            try
            {
                var file = (FtpWebRequest)WebRequest.Create(fileName);
                // Binary mode copies the bytes unchanged instead of using FTP's text-mode
                // transfer.
                file.UseBinary = true;
                file.Method = WebRequestMethods.Ftp.DownloadFile;
                file.Credentials = new NetworkCredential(username, password);
                var stream = file.GetResponse().GetResponseStream();

                // ReSharper disable once UnusedVariable
                var streamReader = new StreamReader(stream);
                if (!Directory.Exists(targetFolder))
                {
                    Directory.CreateDirectory(targetFolder);
                }

                // FileMode.Create replaces an existing local file of the same name.
                var localFile = new FileStream(Path.Combine(targetFolder, Path.GetFileName(fileName)), FileMode.Create);
                var byteBuffer = new byte[2048];
                // Copies in 2048-byte chunks until Read returns 0 at end of stream.
                var bytesRead = stream!.Read(byteBuffer, 0, 2048);
                while (bytesRead > 0)
                {
                    localFile.Write(byteBuffer, 0, bytesRead);
                    bytesRead = stream.Read(byteBuffer, 0, 2048);
                }

                localFile.Close();
                stream.Close();
            }
            catch (Exception e)
            {
                // The log entry joins the message, inner message and stack trace. The rethrow ends
                // the import loop.
                var message = "Error in Ftp import: " + e.Message + " - " + e.InnerException?.Message + " - " + e.StackTrace;
                _logger.LogError(message);
                throw;
            }
        }

        /// <summary>
        /// Applies the configured remote action to a downloaded FTP file. None and an empty name
        /// leave the server untouched.
        /// </summary>
        private void PostProcessFtp(string fileName, FilePostProcessAction remotePostProcessAction)
        {
            if (!string.IsNullOrEmpty(fileName))
            {
                switch (remotePostProcessAction)
                {
                    case FilePostProcessAction.Move:
                        MoveFileOnRemoteFtpServer(fileName);
                        break;
                    case FilePostProcessAction.Delete:
                        DeleteRemoteFile(fileName);
                        break;
                    case FilePostProcessAction.None:
                        break;
                    default:
                        break;
                }
            }
        }

        private void DeleteRemoteFile(string fileName)
        {
            _logger.LogInformation($@"Ftp import - Deleting remote file: {fileName}");
            var request = (FtpWebRequest)WebRequest.Create(fileName);
            request.Method = "DELE";
            request.Credentials = new NetworkCredential(_config.Username, _config.Password);
            var response = (FtpWebResponse)request.GetResponse();
            _ = response.StatusDescription;
            response.Close();
        }

        /// <summary>
        /// Moves a remote FTP file into FilePostProcessPath in up to three requests: a timestamp
        /// query to see whether a file of that name is already there, a delete of that copy when it
        /// is, and a RENAME. The steps are collected in reportLines and logged as one line only
        /// when every step succeeds.
        /// </summary>
        private void MoveFileOnRemoteFtpServer(string fileName)
        {
            var filePostProcessFullName = "/" + _config.FilePostProcessPath + "/" + Path.GetFileName(fileName);
            _logger.LogInformation($@"Ftp import - Moving remote file: {fileName} to: {filePostProcessFullName}");
            var isDuplicate = true;
            var reportLines = new List<string>();
            var line = "Query for the file " + fileName + " in folder " + _config.FilePostProcessPath;
            try
            {
                var request = (FtpWebRequest)WebRequest.Create(_config.Host.TrimEnd('/') + "/" + filePostProcessFullName);
                request.UseBinary = true;
                // A successful GetDateTimestamp (MDTM) reply is taken as proof that the file
                // exists.
                request.Method = WebRequestMethods.Ftp.GetDateTimestamp;
                request.Credentials = new NetworkCredential(_config.Username, _config.Password);
                var response = (FtpWebResponse)request.GetResponse();
                line += ": File is already present in post process folder";
                _logger.LogInformation(line);
                response.Close();
            }
            catch (Exception e)
            {
                // Any failure of the probe, not only a missing file, counts as absent, and the
                // method goes on to the rename.
                _logger.LogError(e.Message ?? "");
                line += ": File is not present in post process folder";
                _logger.LogInformation(line);
                isDuplicate = false;
            }

            reportLines.Add(line);

            // Removing the existing copy first keeps the rename from running into a file of the
            // same name.
            if (isDuplicate)
            {
                var removeDuplicateLine = $@"Remove the duplicate file {filePostProcessFullName} and replace it with the same processed file {fileName}";
                try
                {
                    var request = (FtpWebRequest)WebRequest.Create(_config.Host.TrimEnd('/') + "/" + filePostProcessFullName);
                    request.Method = "DELE";
                    request.Credentials = new NetworkCredential(_config.Username, _config.Password);
                    var response = (FtpWebResponse)request.GetResponse();
                    _ = response.StatusDescription;
                    response.Close();
                }
                catch (Exception e)
                {
                    _logger.LogInformation(e.Message ?? "");
                    throw;
                }

                reportLines.Add(removeDuplicateLine);
            }

            var moveLine = "Move the file " + fileName + " to post process folder " + _config.FilePostProcessPath;
            try
            {
                // RENAME is sent to the source URL with RenameTo set to the rooted target path, so
                // the file moves on the server without any data transfer.
                var request = (FtpWebRequest)WebRequest.Create(fileName);
                request.Method = "RENAME";
                request.Credentials = new NetworkCredential(_config.Username, _config.Password);
                request.RenameTo = filePostProcessFullName;
                var response = (FtpWebResponse)request.GetResponse();
                _ = response.StatusDescription;
                response.Close();
            }
            catch (Exception e)
            {
                _logger.LogInformation(e.Message ?? "");
                throw;
            }

            reportLines.Add(moveLine);
            _logger.LogInformation(string.Join(";", reportLines.ToArray()));
        }

        /// <summary>
        /// Downloads one remote path over its own SFTP session into targetFolder, using the host
        /// and credentials from the configuration.
        /// </summary>
        private void DownloadFileSftp(string fileName, string targetFolder, string username, string password)
        {
            try
            {
                var host = _config.Host.Substring(7);
                using var sftp = new SftpClient(host, _config.Username, _config.Password);
                sftp.Connect();
                if (!Directory.Exists(targetFolder))
                {
                    Directory.CreateDirectory(targetFolder);
                }

                if (Directory.Exists(targetFolder))
                {
                    // The local name is the last part of the remote path, placed under the
                    // absolute form of targetFolder. FileMode.Create overwrites an existing file.
                    using var localFile = new FileStream(Path.Combine(Path.GetFullPath(targetFolder), Path.GetFileName(fileName)), FileMode.Create);
                    sftp.DownloadFile(fileName, localFile);
                }

                sftp.Disconnect();
            }
            catch (Exception e)
            {
                // Same log format as the FTP download, then rethrown to end the import.
                var message = "Error in SFTP import: " + e.Message + " - " + e.InnerException?.Message + " - " + e.StackTrace;
                _logger.LogError(message);
                throw;
            }
        }

        /// <summary>
        /// Applies the remote action to a downloaded SFTP file, opening a new session for each
        /// remote step.
        /// </summary>
        private void PostProcessSftp(string fileName, FilePostProcessAction remotePostProcessAction)
        {
            var host = _config.Host.Substring(7);
            if (!string.IsNullOrEmpty(fileName))
            {
                switch (remotePostProcessAction)
                {
                    case FilePostProcessAction.Move:
                        // No leading slash is added here: path "done" and remote file "/in/a.csv"
                        // give "done/a.csv".
                        var filePostProcessFullName = _config.FilePostProcessPath + "/" + Path.GetFileName(fileName);
                        _logger.LogInformation($@"SFTP import - Moving remote file: {fileName} to: {filePostProcessFullName}");
                        var isDuplicate = true;
                        var reportLines = new List<string>();
                        var line = "Query for the file " + fileName + " in folder " + _config.FilePostProcessPath;

                        try
                        {
                            using (var sftp = new SftpClient(host, _config.Username, _config.Password))
                            {
                                sftp.Connect();
                                // The duplicate check lists the post-process folder and compares
                                // names exactly. If the listing fails, for example because the
                                // folder does not exist, the error is rethrown and nothing is
                                // moved.
                                if (sftp.ListDirectory(_config.FilePostProcessPath).Any(f => f.Name == Path.GetFileName(fileName)))
                                {
                                    line += ": File is already present in post-process folder";
                                    _logger.LogInformation(line);
                                    isDuplicate = true;
                                }
                                else
                                {
                                    line += ": File is not present in post-process folder";
                                    _logger.LogInformation(line);
                                    isDuplicate = false;
                                }

                                sftp.Disconnect();
                            }
                        }
                        catch (Exception e)
                        {
                            _logger.LogError(e.Message ?? "");
                            throw;
                        }

                        reportLines.Add(line);

                        // An existing copy is deleted first so RenameFile does not run into it.
                        if (isDuplicate)
                        {
                            var removeDuplicateLine = $@"Remove the duplicate file {filePostProcessFullName} and replace it with the same processed file {fileName}";
                            try
                            {
                                using var sftp = new SftpClient(host, _config.Username, _config.Password);
                                sftp.Connect();
                                sftp.DeleteFile(filePostProcessFullName);
                                sftp.Disconnect();
                                reportLines.Add(removeDuplicateLine);
                            }
                            catch (Exception e)
                            {
                                _logger.LogError($@"Error removing duplicate file: {e.Message}");
                                throw;
                            }
                        }

                        var moveLine = "Move the file " + fileName + " to post-process folder " + _config.FilePostProcessPath;
                        try
                        {
                            using var sftp = new SftpClient(host, _config.Username, _config.Password);
                            sftp.Connect();
                            // RenameFile moves the file on the server, so later listings of
                            // FromFolder no longer include it.
                            sftp.RenameFile(fileName, filePostProcessFullName);
                            sftp.Disconnect();
                        }
                        catch (Exception e)
                        {
                            _logger.LogError($@"Error moving file: {e.Message}");
                            throw;
                        }

                        reportLines.Add(moveLine);
                        // The report is logged only after every step above has succeeded, since
                        // each failure rethrows.
                        _logger.LogInformation(string.Join(";", reportLines));
                        break;

                    case FilePostProcessAction.Delete:
                        _logger.LogInformation($"SFTP import - Deleting remote file: {fileName}");
                        try
                        {
                            using var sftp = new SftpClient(host, _config.Username, _config.Password);
                            sftp.Connect();
                            // Deletes the remote file by its full path.
                            sftp.DeleteFile(fileName);
                            sftp.Disconnect();
                        }
                        catch (Exception e)
                        {
                            _logger.LogError($"Error deleting file: {e.Message}");
                            throw;
                        }

                        break;
                    case FilePostProcessAction.None:
                        break;
                }
            }
        }
    }
}
