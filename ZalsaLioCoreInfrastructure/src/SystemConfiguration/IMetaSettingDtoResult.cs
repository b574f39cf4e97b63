/*
 * A property name and its value, both strings, as GetAllMetaSettings returns.
 */
namespace ZalsaLio.Core.Infrastructure.SystemConfiguration;

public interface IMetaSettingDtoResult
{
    string Property { get; }
    string Value { get; }
}
