namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    /// <summary>
    /// Cost figures for an item, held as decimals like the item's other costs.
    /// </summary>
    public class Costpricestatistics
    {
        public decimal lastCost { get; set; }
        public decimal averageCost { get; set; }
        public decimal minCost { get; set; }
        public decimal maxCost { get; set; }
    }
}
