namespace ZalsaLio.ExternalSync.Edi.Shared.EdiNote
{
    /// <summary>
    /// A parsed supplier delivery note or order confirmation.
    /// </summary>
    public class Edi
    {
        public string CustomerNumber { get; set; }
        public string SupplierName { get; set; }
        public string Reference { get; set; }
        public string OrderMarking { get; set; }
        public string OrderNumber { get; set; }
        public DateTime? Date { get; set; }
        public IEnumerable<EdiLine> Lines { get; set; }
    }

    public class EdiLine
    {
        public string ArticleNo { get; set; }
        public string Name { get; set; }
        public decimal? Quantity { get; set; }
        public string Unit { get; set; }
        public decimal? PriceBuy { get; set; }
        public decimal? Discount { get; set; }
    }

    /// <summary>
    /// edinote.int_status; a new note is 0, as the Zenvatra import also writes.
    /// </summary>
    public enum EdiStatus
    {
        NotProcessed = 0
    }
}
