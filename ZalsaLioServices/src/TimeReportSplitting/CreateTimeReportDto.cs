/*
 * Mutable request describing a new time report for a workorder and company, carrying its lines as
 * DTOs.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;

namespace ZalsaLio.Services.TimeReportSplitting
{
    public class CreateTimeReportDto : ICreateTimeReportDto
    {
        public int WorkorderId { get; set; }
        public int CompanyId { get; set; }
        public IEnumerable<ICreateTimeReportLineDto> TimeReportLines { get; set; }
    }
}
