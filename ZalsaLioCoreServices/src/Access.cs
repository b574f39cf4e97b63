/*
 * Declares the access service and its two models. One model holds group names with a required
 * salesman id, and the other holds a property name with nullable salesman and resource ids.
 * Neither method returns a result.
 */
using System.Collections.Generic;

namespace ZalsaLio.Core.Services.Access;

public interface IAccessService
{
    void SynchronizeAccessGroups(ISynchronizeAccessGroupsModel model);
    void AddResourceAccess(IAddResourceAccessModel model);
}

public interface IAddResourceAccessModel
{
    int? SalesmanId { get; }
    string PropertyName { get; }
    int? Resource { get; }
}

public interface ISynchronizeAccessGroupsModel
{
    IEnumerable<string> AccessGroups { get; }
    int SalesmanId { get; }
}
