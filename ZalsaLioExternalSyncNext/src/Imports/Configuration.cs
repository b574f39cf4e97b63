/*
 * Holds the constant name that identifies the Next sync system.
 */
namespace ZalsaLio.ExternalSync.Next.Imports
{
    public static class Configuration
    {
        public const string SYNC_SYSTEM_NAME = "Next";
    }
}
