/*
 * Groups a workorder id and a company id with a sequence of ICreateTimeReportLineDto lines to
 * create.
 */
using System.Collections.Generic;

namespace ZalsaLio.Core.Infrastructure.TimeReportSplitting;

public interface ICreateTimeReportDto
{
    int WorkorderId { get; }
    int CompanyId { get; }
    IEnumerable<ICreateTimeReportLineDto> TimeReportLines { get; }
}
