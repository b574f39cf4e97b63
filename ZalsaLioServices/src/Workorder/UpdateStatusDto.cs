/*
 * Carries a work order id and a status from an IUpdateStatusModel into the IUpdateStatusDto shape,
 * reading both from the model whenever they are accessed.
 */
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Services.Workorder
{
    public class UpdateStatusDto : IUpdateStatusDto
    {
        private readonly IUpdateStatusModel _model;

        public UpdateStatusDto(IUpdateStatusModel model)
        {
            _model = model;
        }

        public int Id => _model.Id;

        public WorkorderStatus Status => _model.Status;
    }
}
