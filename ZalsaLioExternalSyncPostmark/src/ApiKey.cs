/*
 * Holds the fallback key used when no Postmark API key setting exists.
 */
namespace ZalsaLio.ExternalSync.Postmark
{
    public class ApiKey
    {
        public const string DEFAULT = "POSTMARK_API_KEY_PLACEHOLDER";
    }
}
