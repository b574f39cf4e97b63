/*
 * Carries a salesman id and the access group names to IAccessService.SynchronizeAccessGroups,
 * keeping the given sequence reference as is.
 */
using ZalsaLio.Core.Services.Access;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Hantverksdata.Imports.Salesman
{
    internal class SynchronizeAccessGroupsModel : ISynchronizeAccessGroupsModel
    {

        public SynchronizeAccessGroupsModel(int salesmanId, IEnumerable<string> accessGroups)
        {
            SalesmanId = salesmanId;
            AccessGroups = accessGroups;
        }

        public IEnumerable<string> AccessGroups { get; }

        public int SalesmanId { get; }
    }
}
