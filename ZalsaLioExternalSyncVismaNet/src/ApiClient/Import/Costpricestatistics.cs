namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    /// <summary>
    /// Cost figures for an item, held as whole numbers.
    /// </summary>
    public class Costpricestatistics
    {
        public int lastCost { get; set; }
        public int averageCost { get; set; }
        public int minCost { get; set; }
        public int maxCost { get; set; }
    }
}
