/*
 * Input to IValbeTraRepository.AddTimeReport. It carries a work-order id and its own TimeReportId.
 */
using System;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    public interface IAddTimeReportDto
    {
        int WorkorderId { get; }
        string Description { get; }
        int? SalesmanId { get; }
        DateTime? Date { get; }
        string ExternalSystem { get; }
        int TimeReportId { get; }
    }
}
