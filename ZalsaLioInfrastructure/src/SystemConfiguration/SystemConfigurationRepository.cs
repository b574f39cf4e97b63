/*
 * Reads system configuration from the database. Each call opens a new context with the configured
 * connection string and disposes it when the call returns.
 */
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Infrastructure.SystemConfiguration;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.SystemConfiguration
{
    public class SystemConfigurationRepository : ISystemConfigurationRepository
    {
        private readonly ISystemOptions _systemOptions;
        public SystemConfigurationRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }
        public IEnumerable<IMetaSettingDtoResult> GetAllMetaSettings()
        {
            using var entities = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
            // ToList runs the query before the context is disposed at the end of the method.
            return entities.meta_setting.Select(x => new MetaSettingDtoResult
            {
                Value = x.str_value,
                Property = x.str_property
            }).ToList();
        }

        public string GetSystemHash()
        {
            using var entities = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
            // Returns an empty string when no user named "system" exists or its hash is null.
            return entities.salesman.Where(x => x.str_username == "system").Select(x => x.str_quicklogin_hash).FirstOrDefault() ?? string.Empty;
        }

        public int? GetSystemSalesman()
        {
            using var entities = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
            // Casting the id to int? lets a missing system user yield null, which is then replaced
            // by 0, so callers get 0 rather than null.
            return entities.salesman.Where(x => x.str_username == "system").Select(x => (int?)x.id).FirstOrDefault() ?? 0;
        }
    }
}
