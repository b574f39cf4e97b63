/*
 * Plain data holder for one wholesaler returned by GetCustomerWholesalers; its Id keys the
 * category and supplier lookups.
 */
namespace ZalsaLio.ExternalSync.Zenvatra.ApiClient.Import
{
    public class CustomerWholeSaler
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public bool TrialAvailable { get; set; }
        public string ImageUrl { get; set; }
        public bool HasLogin { get; set; }
    }
}
