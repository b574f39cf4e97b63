/*
 * Holds one constant, the sync system name "Mailimport".
 */
namespace ZalsaLio.ExternalSync.MailParser.Constants
{
    public class Configuration
    {
        public const string SYNC_STSTEM_NAME = "Mailimport";
    }
}
