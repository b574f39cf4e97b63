namespace ZalsaLio.Core.Infrastructure.MetaSetting
{
    /// <summary>
    ///  Defines the properties and methods of the IMetaSettingDto.
    /// </summary>
    public interface IMetaSettingDto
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
        /// MetaSetting Description
        /// </summary>
        string Description { get; }

        /// <summary>
        /// MetaSetting FieldType
        /// </summary>
        int FieldType { get; }
    }
}
