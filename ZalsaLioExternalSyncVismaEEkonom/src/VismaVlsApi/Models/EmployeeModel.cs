/*
 * Employee entry from the employees list. ModifiedUtc is the field the fetchFrom filter compares.
 */
using System;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models
{
    public class EmployeeModel
    {
        public string Id { get; set; }
        public string EmployeeNumber { get; set; }
        public DateTime? ModifiedUtc { get; set; }
    }
}
