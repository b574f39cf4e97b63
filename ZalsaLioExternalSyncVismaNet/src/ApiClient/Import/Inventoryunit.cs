namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    /// <summary>
    /// Relates a fromUnit to a toUnit for one item, with its item class and record id. unitRate and
    /// priceAdjustmentMultiplier are ints that read as 0 when absent.
    /// </summary>
    public class Inventoryunit {
        public int unitType { get; set; }
        public Itemclass itemClass { get; set; }
        public int inventoryID { get; set; }
        public string toUnit { get; set; }
        public string sampleToUnit { get; set; }
        public string fromUnit { get; set; }
        public string unitMultDiv { get; set; }
        public int unitRate { get; set; }
        public int priceAdjustmentMultiplier { get; set; }
        public int recordID { get; set; }
    }
}
