using System.Collections.Generic;

namespace ZalsaLio.Core.Infrastructure.Resource
{
    /// <summary>
    /// DTO containing Resource info.
    /// </summary>
    public interface IResourceDto
    {
        /// <summary>
        /// DTO containing Resource info.
        /// </summary>
        string IdentityColumnName { get; }

        /// <summary>
        /// DTO containing Resource info.
        /// </summary>
        string IdentityValue { get; }

        /// <summary>
        /// DTO containing Resource info.
        /// </summary>
        IEnumerable<string> MappingFields { get; }
    }
}
