/*
 * Pairs a unit's number with its name, as mapped from object_value rows.
 */
namespace ZalsaLio.ExternalSync.Also.ImportInvoices.Models.Melroro
{
    public class UnitModel
    {
        public int No { get; set; }
        public string Name { get; set; }
    }
}
