/*
 * One time report returned by GetExternalWorkorderNewTimeReports, with its own id, its workorder's
 * id, status and external reference, and a nullable date.
 */
using ZalsaLio.Core.Types.Enums;
using System;

namespace ZalsaLio.Core.Infrastructure.Workorder
{
    public interface ITimeReportDtoResult
    {
        string Description { get; }
        string ExternalReference { get; }
        DateTime? Date { get; }
        int WorkorderId { get; }
        WorkorderStatus WorkorderStatus { get; }
        int Id { get; }
    }
}
