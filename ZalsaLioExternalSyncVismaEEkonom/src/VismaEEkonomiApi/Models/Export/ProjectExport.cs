/*
 * Shapes a project for export. Name and StartDate are non-nullable, and an unset StartDate is
 * DateTime.MinValue. EndDate, customer, notes and status may stay null.
 */
using System;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export
{
    public class ProjectExport
    {
        public string? Number { get; set; }
        public string Name { get; set; } = null!;
        public DateTime StartDate { get; set; }
        public DateTime? EndDate { get; set; }
        public string? CustomerId { get; set; }
        public string? Notes { get; set; }
        public int? Status { get; set; }
    }
}
