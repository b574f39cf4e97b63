/*
 * Reads configuration: the meta settings, the system hash, and a system salesman id that is int?
 * and may be null.
 */
using System.Collections.Generic;

namespace ZalsaLio.Core.Infrastructure.SystemConfiguration;

public interface ISystemConfigurationRepository
{
    IEnumerable<IMetaSettingDtoResult> GetAllMetaSettings();
    string GetSystemHash();
    int? GetSystemSalesman();
}
