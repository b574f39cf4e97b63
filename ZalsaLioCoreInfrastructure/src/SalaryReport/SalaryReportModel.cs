/*
 * Holds one salary report row: salesman, status, period text, and created and modified times, with
 * every value optional except Id.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.SalaryReport
{
    public class SalaryReportModel
    {
        public int Id { get; set; }
        public int? SalesmanId { get; set; }
        public SalaryReportStatus? Status { get; set; }
        public string Period { get; set; }
        public DateTime? Created { get; set; }
        public DateTime? Modified { get; set; }
    }
}
