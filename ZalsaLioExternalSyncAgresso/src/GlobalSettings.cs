/*
 * Holds BATCH, a shared compile-time constant of 100.
 */
namespace ZalsaLio.ExternalSync.Agresso
{
    public class GlobalSettings
    {
        public const int BATCH = 100;
    }
}
