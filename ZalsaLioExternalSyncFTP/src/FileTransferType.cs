/*
 * Protocol parsed from the host prefix; parsing yields only Ftp or Sftp.
 */
namespace ZalsaLio.ExternalSync.FTP
{
    public enum FileTransferType
    {
        None,
        Ftp,
        Sftp
    }
}
