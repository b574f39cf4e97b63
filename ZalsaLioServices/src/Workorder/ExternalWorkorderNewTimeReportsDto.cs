/*
 * Exposes the external system and the fetch start time of an IExternalWorkorderNewTimeReportsModel
 * as an IExternalWorkorderNewTimeReportsDto.
 */
using System;
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.Services.Workorder
{
    public class ExternalWorkorderNewTimeReportsDto : IExternalWorkorderNewTimeReportsDto
    {
        private readonly IExternalWorkorderNewTimeReportsModel _model;

        public string ExternalSystem { get { return _model.ExternalSystem; } }

        /// <summary>
        /// A plain DateTime here, so unlike the other update DTOs the start time always has a
        /// value.
        /// </summary>
        public DateTime FetchFrom { get { return _model.FetchFrom; } }


        public ExternalWorkorderNewTimeReportsDto(IExternalWorkorderNewTimeReportsModel model)
        {
            _model = model;
        }
    }
}
