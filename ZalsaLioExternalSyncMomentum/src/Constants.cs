/*
 * Holds the external system name that ImportModel reports as its source.
 */
namespace ZalsaLio.ExternalSync.Momentum
{
    public class Constants
    {
        public const string ExternalSystem = "Momentum";
    }
}
