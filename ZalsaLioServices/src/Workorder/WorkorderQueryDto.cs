/*
 * Exposes the dynamic query list of an IWorkorderQueryModel as an IWorkorderQueryDto; the class
 * has no access modifier and so is internal, meaning only its own assembly can create it.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.DynamicQuery;

namespace ZalsaLio.Services.Workorder
{
    class WorkorderQueryDto : IWorkorderQueryDto
    {
        private readonly IWorkorderQueryModel _model;

        public IEnumerable<IDynamicQuery> DynamicQueries => _model.DynamicQueries;

        public WorkorderQueryDto(IWorkorderQueryModel model)
        {
            _model = model;
        }
    }
}
