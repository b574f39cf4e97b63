/*
 * Immutable request carrying a salesman id and the access group names to synchronize for it; the
 * sequence is stored as given.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Services.Access;

namespace ZalsaLio.ExternalSync.CatalystOne.Imports.Employee
{
    public class SynchronizeAccessGroupsModel : ISynchronizeAccessGroupsModel
    {
        public int SalesmanId { get; }

        public IEnumerable<string> AccessGroups { get; }

        public SynchronizeAccessGroupsModel(int salesmanId, IEnumerable<string> accessGroups)
        {
            SalesmanId = salesmanId;
            AccessGroups = accessGroups;
        }
    }
}
