/*
 * Pairs an Ssn with an optional decimal Amount; both members are nullable.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export
{
    public class SalesDocumentRotRutReductionPersonExport
    {
        public string? Ssn { get; set; }
        public decimal? Amount { get; set; }
    }
}
