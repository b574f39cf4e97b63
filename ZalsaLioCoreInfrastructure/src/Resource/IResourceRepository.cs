using System.Collections.Generic;

namespace ZalsaLio.Core.Infrastructure.Resource
{
    /// <summary>
    /// Interface for Resource repository
    /// </summary>
    public interface IResourceRepository
    {
        /// <summary>
        /// Returns resource
        /// </summary>
        IEnumerable<IResourceDtoResult> GetResource(IResourceDto resourceDto);
    }
}
