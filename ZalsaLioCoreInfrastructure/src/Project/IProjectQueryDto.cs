using System.Collections.Generic;
using ZalsaLio.Core.Types.DynamicQuery;

namespace ZalsaLio.Core.Infrastructure.Project
{
    /// <summary>
    /// Defines the methods and properties of the ProjectQueryDto.
    /// </summary>
    public interface IProjectQueryDto
    {
        /// <summary>
        ///  Gets the fields for the query
        /// </summary>
        IEnumerable<IDynamicQuery> DynamicQueries { get; } 
    }
}
