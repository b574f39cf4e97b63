/*
 * Read-only view over a meta setting DTO that exposes its property name and value by reading the
 * wrapped object on every access.
 */
using ZalsaLio.Core.Infrastructure.SystemConfiguration;
using ZalsaLio.Core.Services.SystemConfiguration;

namespace ZalsaLio.Services.SystemConfiguration
{
    public class MetaSettingModelResult : IMetaSettingModelResult
    {
        private readonly IMetaSettingDtoResult _metaSetting;

        public string Property => _metaSetting.Property;
        public string Value => _metaSetting.Value;

        public MetaSettingModelResult(IMetaSettingDtoResult metaSetting)
        {
            _metaSetting = metaSetting;
        }
    }
}
