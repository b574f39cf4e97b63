/*
 * Forwards the company id, the external system and an optional FetchFrom from an
 * IExternalWorkorderUpdatesModel to the IExternalWorkorderUpdatesDto interface, reading the model
 * on each access.
 */
using System;
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.Services.Workorder
{
    public class ExternalWorkorderUpdatesDto : IExternalWorkorderUpdatesDto
    {
        private readonly IExternalWorkorderUpdatesModel _model;

        public int CompanyId => _model.CompanyId;

        public string ExternalSystem => _model.ExternalSystem;

        public DateTime? FetchFrom => _model.FetchFrom;

        public ExternalWorkorderUpdatesDto(IExternalWorkorderUpdatesModel model)
        {
            _model = model;
        }
    }
}
