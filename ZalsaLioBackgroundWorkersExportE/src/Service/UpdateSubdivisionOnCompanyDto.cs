/*
 * Pair of Id and SubdivisionId that implements IUpdateSubdivisionOnCompanyDto from ZalsaLio.Core.
 */
namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.Service
{
    public class UpdateSubdivisionOnCompanyDto : ZalsaLio.Core.Infrastructure.Company.IUpdateSubdivisionOnCompanyDto
    {
        public int Id { get; set; }
        public int SubdivisionId { get; set; }
    }
}
