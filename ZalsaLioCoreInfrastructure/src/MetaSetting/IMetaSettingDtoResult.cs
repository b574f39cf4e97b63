using System;

namespace ZalsaLio.Core.Infrastructure.MetaSetting
{
    /// <summary>
    /// Setting as read back, with Modified added. Description and FieldType from IMetaSettingDto
    /// are not returned.
    /// </summary>
    public interface IMetaSettingDtoResult
    {
        /// <summary>
        /// MetaSetting Property
        /// </summary>
        string Property { get; }

        /// <summary>
        /// MetaSetting field Value
        /// </summary>
        string Value { get; }

        /// <summary>
        /// Date when the setting was modified.
        /// </summary>
        DateTime Modified { get; }
    }
}
