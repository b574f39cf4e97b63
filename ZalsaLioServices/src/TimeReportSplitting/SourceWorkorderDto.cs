/*
 * Presents a source workorder model as the DTO the repository takes when it looks up target
 * workorders. Group and workorder id are read from the model on each access.
 */
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.Services.TimeReportSplitting
{
    public class SourceWorkorderDto : ISourceWorkorderDto
    {
        public SourceWorkorderDto(ISourceWorkorderModel sourceWorkorderDto)
        {
            _sourceWorkorderDto = sourceWorkorderDto;
        }

        private readonly ISourceWorkorderModel _sourceWorkorderDto;

        public int GroupId => _sourceWorkorderDto.GroupId;
        public int WorkorderId => _sourceWorkorderDto.WorkorderId;
    }
}
