/*
 * Declares how a salesman's access group names are synchronized and how access to a resource is
 * added by property name.
 */
using System.Collections.Generic;

namespace ZalsaLio.Core.Infrastructure.Access
{
    public interface IAccessRepository
    {
        void SynchronizeAccessGroups(ISynchronizeAccessGroupsDto dto);
        void AddResourceAccess(IResourceAccessDto dto);
        
    }

    public interface ISynchronizeAccessGroupsDto
    {
        IEnumerable<string> AccessGroups { get; }
        int SalesmanId { get; }
    }
    
    public interface IResourceAccessDto
    {
        /// <summary>
        /// SalesmanId and Resource are nullable here, unlike the required SalesmanId on the
        /// synchronize input.
        /// </summary>
        int? SalesmanId { get; }
        string PropertyName { get; }
        int? Resource { get; }
    }
    
}
