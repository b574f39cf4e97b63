/*
 * Forwards the filter values of an IGetExternalWorkordersByStatusesModel: a company, an external
 * system, an optional start time, and lists of statuses to include and exclude.
 */
using System;
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Services.Workorder
{
    public class GetExternalWorkordersByStatusesDto : IGetExternalWorkordersByStatusesDto
    {
        private readonly IGetExternalWorkordersByStatusesModel _model;

        public GetExternalWorkordersByStatusesDto(IGetExternalWorkordersByStatusesModel model)
        {
            _model = model;
        }

        public int CompanyId =>  _model.CompanyId;
        public string ExternalSystem => _model.ExternalSystem;
        public DateTime? FetchFrom => _model.FetchFrom;
        /// <summary>
        /// Both status arrays come straight from the model, with no check here for null, empty or
        /// overlapping entries.
        /// </summary>
        public WorkorderStatus[] IncludeStatus => _model.IncludeStatus;
        public WorkorderStatus[] ExcludeStatus => _model.ExcludeStatus;
    }
}
