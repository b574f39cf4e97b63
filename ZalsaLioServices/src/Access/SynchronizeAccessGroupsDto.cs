/*
 * Adapter that presents a synchronize-access-groups model as the repository's DTO. AccessGroups
 * returns the model's own sequence, so a lazy sequence is only enumerated when the repository
 * reads it.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Infrastructure.Access;
using ZalsaLio.Core.Services.Access;

namespace ZalsaLio.Services.Access
{
    public class SynchronizeAccessGroupsDto : ISynchronizeAccessGroupsDto
    {
        private readonly ISynchronizeAccessGroupsModel _model;

        public IEnumerable<string> AccessGroups => _model.AccessGroups;
        public int SalesmanId => _model.SalesmanId;

        public SynchronizeAccessGroupsDto(ISynchronizeAccessGroupsModel model)
        {
            _model = model;
        }
    }
}
