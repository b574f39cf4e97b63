/*
 * Serves system configuration by delegating to the repository. Meta settings are wrapped one by
 * one in MetaSettingModelResult, while the system hash and the system salesman id pass through as
 * returned.
 */
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Infrastructure.SystemConfiguration;
using ZalsaLio.Core.Services.SystemConfiguration;

namespace ZalsaLio.Services.SystemConfiguration
{
    public class SystemConfigurationService : ISystemConfigurationService
    {
        private readonly ISystemConfigurationRepository _systemConfigurationRepository;

        public SystemConfigurationService(ISystemConfigurationRepository systemConfigurationRepository)
        {
            _systemConfigurationRepository = systemConfigurationRepository;
        }

        public IEnumerable<IMetaSettingModelResult> GetAllMetaSettings()
        {
            var metaSettings = _systemConfigurationRepository.GetAllMetaSettings();

            // The Select is deferred, so the wrappers are built only when the caller enumerates
            // the result, and built again on each enumeration.
            return metaSettings
                .Select(x => new MetaSettingModelResult(x));
        }

        public string GetSystemHash()
        {
            return _systemConfigurationRepository.GetSystemHash();
        }

        public int? GetSystemSalesman()
        {
            return _systemConfigurationRepository.GetSystemSalesman();
        }
    }
}
