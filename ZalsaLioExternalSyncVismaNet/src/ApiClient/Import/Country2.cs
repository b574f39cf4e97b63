/*
 * Has the same id and name shape as Country1; Deliveryaddress uses this type for its country.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    public class Country2 {
        public string id { get; set; }

        public string name { get; set; }
    }
}
