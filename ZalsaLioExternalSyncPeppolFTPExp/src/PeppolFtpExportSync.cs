/*
 * Uploads the files found directly in the local source folder to the remote folder over one SFTP
 * session. After each upload, the file is moved to a timestamped name in the Sent subfolder. An
 * empty folder returns NoChanges without connecting.
 */
using System;
using System.IO;
using Microsoft.Extensions.Logging;
using Renci.SshNet;
using ZalsaLio.Core.SharedKernel.ExternalSync;

namespace ZalsaLio.ExternalSync.PeppolFTP.Export;

public class PeppolFtpExportSync : BaseExternalSync
{
    private readonly PeppolFtpExportConfig _config;
    private readonly ILogger<PeppolFtpExportSync> _logger;

    public PeppolFtpExportSync(PeppolFtpExportConfig config, ILogger<PeppolFtpExportSync> logger)
    {
        _config = config;
        _logger = logger;
    }

    public override IExternalSyncResult Run()
    {
        // GetFiles lists only top-level files, so files already archived in the Sent subfolder are
        // not picked up again.
        var sourceFiles = Directory.GetFiles(_config.FromFolder);
        
        if (sourceFiles.Length == 0)
        {
            return NoChanges();
        }

        var processedFolderPath = Path.Combine(_config.FromFolder, _config.ProcessedFolder);
        if (!Directory.Exists(processedFolderPath)) Directory.CreateDirectory(processedFolderPath);

        using (var sftpClient = new SftpClient(_config.Host, _config.Username, _config.Password))
        {
            sftpClient.Connect();
            
            foreach (var sourceFile in sourceFiles)
            {
                var remoteFile = Path.Combine(_config.ToFolder, Path.GetFileName(sourceFile));
                _logger.LogInformation($"Peppol SFTP: export local file: {sourceFile} to remote: {remoteFile}");
                
                // The using block closes the read stream before the file is moved below.
                using (var fileStream = File.OpenRead(sourceFile)) sftpClient.UploadFile(fileStream, remoteFile);

                // The move happens only after UploadFile returns. If an upload throws, the
                // exception leaves the loop, and that file and every later one stay in the source
                // folder.
                var destinationFile = _config.GetSentFilePath(sourceFile, DateTime.Now);
                File.Move(sourceFile, destinationFile);
            }
            
            sftpClient.Disconnect();
        }
        
        return CompletedWithChanges();
    }
}
