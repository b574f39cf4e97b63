/*
 * Declares reads of all meta settings as property and value string pairs, a system hash string,
 * and an optional system salesman id.
 */
using System.Collections.Generic;

namespace ZalsaLio.Core.Services.SystemConfiguration;

public interface ISystemConfigurationService
{
    IEnumerable<IMetaSettingModelResult> GetAllMetaSettings();
    string GetSystemHash();
    int? GetSystemSalesman();
}

public interface IMetaSettingModelResult
{
    string Property { get; }
    string Value { get; }
}
