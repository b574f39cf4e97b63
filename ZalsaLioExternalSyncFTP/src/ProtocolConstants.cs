/*
 * Host URL prefixes that decide between FTP and SFTP transfers.
 */
namespace ZalsaLio.ExternalSync.FTP
{
    public static class ProtocolConstants
    {
        public const string FTP = "ftp://";
        public const string SFTP = "sftp://";
    }
}
