using System.Collections.Generic;

namespace ZalsaLio.Core.Infrastructure.MetaSetting
{
    /// <summary>
    /// Defines the methods and properties used for the MetaSettingRepository-class.
    /// </summary>
    public interface IMetaSettingRepository
    {
        /// <summary>
        /// Looks up one setting by property name.
        /// </summary>
        IMetaSettingDtoResult GetProperty(string property);
        /// <summary>
        /// Returns the settings whose property matches the given prefix.
        /// </summary>
        IEnumerable<IMetaSettingDtoResult> GetProperties(string prefix);

        /// <summary>
        /// Returns the setting as stored, so the caller gets its Modified date.
        /// </summary>
        IMetaSettingDtoResult Save(IMetaSettingDto dto);
    }
}
