/*
 * Holds the fallback external system name used when config leaves it blank.
 */
using ZalsaLio.Core.Types.Extensions.String;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.Melroro
{
    public class Configuration
    {
        public const string DefaultExternalSystem = "Melroro";
    }
}
