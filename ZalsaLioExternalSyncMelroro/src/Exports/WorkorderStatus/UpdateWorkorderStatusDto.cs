/*
 * Turns one workorder update into a status-update request. The external reference, parsed with
 * ToInt, becomes the dbo.workorder Id that the repository's UPDATE matches, and the status passes
 * through unchanged.
 */
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.ExternalSync.Melroro.ValbeTra;

namespace ZalsaLio.ExternalSync.Melroro.Exports.WorkorderStatus
{
    public class UpdateWorkorderStatusDto : IUpdateWorkorderStatusDto
    {
        private readonly IExternalWorkorderUpdatesModelResult _workorder;

        public int Id => _workorder.ExternalReference.ToInt();

        public Core.Types.Enums.WorkorderStatus Status => _workorder.Status;

        public UpdateWorkorderStatusDto(IExternalWorkorderUpdatesModelResult workorder)
        {
            _workorder = workorder;
        }
    }
}
