/*
 * Gathers the export settings: the local source folder comes from the sync config's first
 * parameter, and the SFTP host, credentials and remote folder come from meta settings that share
 * one prefix. Construction fails if any of those settings is blank. The class also builds the
 * archive path for each file after it is sent.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using ZalsaLio.Core.Infrastructure.MetaSetting;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.PeppolFTP.Export;

public class PeppolFtpExportConfig
{
    public readonly string FromFolder;
    public readonly string Host;
    public readonly string Username;
    public readonly string Password;
    public readonly string ToFolder;
    public readonly string ProcessedFolder = "Sent";

    public PeppolFtpExportConfig(ExternalSyncConfig syncConfig, IMetaSettingRepository metaSettingRepository)
    {
        FromFolder = syncConfig.Parameter1;
        
        // All settings under the shared prefix are fetched in one call, so each ReadSetting below
        // only searches this in-memory result.
        var metaSettings = metaSettingRepository.GetProperties("system_peppol_ftp_");
        Host = ReadSetting("system_peppol_ftp_host", metaSettings);
        Username = ReadSetting("system_peppol_ftp_username", metaSettings);
        Password = ReadSetting("system_peppol_ftp_password", metaSettings);
        ToFolder = ReadSetting("system_peppol_ftp_tofolder", metaSettings);
    }

    private static string ReadSetting(string name, IEnumerable<IMetaSettingDtoResult> settings)
    {
        var value = settings.FirstOrDefault(x => x.Property == name)?.Value;
        
        // A missing setting and a whitespace-only value both throw, so a constructed config never
        // holds a blank host, credential or remote folder.
        if (string.IsNullOrWhiteSpace(value)) throw new InvalidDataException($"MetaSetting '{name}' is required.");
        
        return value;
    }

    public string GetSentFilePath(string sourceFile, DateTime timestamp)
    {
        var fileNameWithoutExtension = Path.GetFileNameWithoutExtension(sourceFile);
        var extension = Path.GetExtension(sourceFile);
        // For example, report.xml becomes report_ followed by 14 digits running from year to
        // second, then .xml. Two sends of the same name in different seconds therefore get
        // distinct archive names.
        var destinationFilename = $"{fileNameWithoutExtension}_{timestamp:yyyyMMddHHmmss}{extension}";
        return Path.Combine(FromFolder, ProcessedFolder, destinationFilename);
    }
}
