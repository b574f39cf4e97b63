/*
 * Exposes the work order id of an ILastTimeReportModel as an ILastTimeReportDto.
 */
using Ardalis.GuardClauses;
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.Services.Workorder
{
    public class LastTimeReportDto : ILastTimeReportDto
    {
        private readonly ILastTimeReportModel _model;

        public int WorkorderId => _model.WorkorderId;

        public LastTimeReportDto(ILastTimeReportModel model)
        {
            // Guard.Against.Null throws ArgumentNullException for a null model, so WorkorderId
            // never reads through a null reference.
            Guard.Against.Null(model, nameof(model));
            _model = model;
        }
    }
}
