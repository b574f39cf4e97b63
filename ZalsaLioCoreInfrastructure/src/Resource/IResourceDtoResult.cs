using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.Infrastructure.Resource
{
    /// <summary>
    /// DTO containing Resource:GeoShape info.
    /// </summary>
    public interface IResourceDtoResult
    {
        /// <summary>
        /// GeoShape identifie.
        /// </summary>
        string GeoShapeIdentifier { get; }

        /// <summary>
        /// Resource identifier.
        /// </summary>
        int ResourceId { get; }

        /// <summary>
        /// Resource type
        /// </summary>
        ResourceType ResourceType { get; }

        /// <summary>
        /// Resource identifier.
        /// </summary>
        string IdentityColumnName { get; }

        /// <summary>
        /// Resource identifier.
        /// </summary>
        string IdentityValue { get; }
    }
}
