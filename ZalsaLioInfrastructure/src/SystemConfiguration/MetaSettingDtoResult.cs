/*
 * Holds one property name with its string value from the meta settings table.
 */
using ZalsaLio.Core.Infrastructure.SystemConfiguration;

namespace ZalsaLio.Infrastructure.SystemConfiguration
{
    public class MetaSettingDtoResult : IMetaSettingDtoResult
    {
        public string Property { get; set; }
        public string Value { get; set; }
    }
}
