/*
 * Parses the protocol from the host setting and turns the file-name wildcard into an anchored
 * regular expression for matching.
 */
namespace ZalsaLio.ExternalSync.FTP
{
    using System;
    using System.Text.RegularExpressions;

    internal static class StringExtensions
    {
        internal static FileTransferType GetFileTransferType(this string host)
        {
            if (host.StartsWith(ProtocolConstants.FTP))
            {
                return FileTransferType.Ftp;
            }

            if (host.StartsWith(ProtocolConstants.SFTP))
            {
                return FileTransferType.Sftp;
            }

            throw new ArgumentException($"Host property must start with a protocol specification - {ProtocolConstants.FTP} or {ProtocolConstants.SFTP}");
        }

        internal static string WildCardToRegular(this string wildcard)
        {
            // "*.csv" escapes to "\*\.csv" and becomes "^.*\.csv$", and each "?" matches exactly
            // one character.
            return "^" + Regex.Escape(wildcard).Replace("\\?", ".").Replace("\\*", ".*") + "$";
        }
    }
}
