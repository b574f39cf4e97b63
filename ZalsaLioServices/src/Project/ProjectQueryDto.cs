/*
 * Hands a project query model's dynamic query collection to the infrastructure side; the sequence
 * is passed through on each read, not copied or enumerated here.
 */
using ZalsaLio.Core.Infrastructure.Project;
using ZalsaLio.Core.Services.Project;
using ZalsaLio.Core.Types.DynamicQuery;
using System.Collections.Generic;

namespace ZalsaLio.Services.Project
{
    public class ProjectQueryDto : IProjectQueryDto
    {
        private readonly IProjectQueryModel _model;

        public IEnumerable<IDynamicQuery> DynamicQueries => this._model.DynamicQueries;

        public ProjectQueryDto(IProjectQueryModel model)
        {
            _model = model;
        }
    }
}
