/*
 * Carries a country as an id and a name; Invoiceaddress uses this type for its country.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    public class Country1 {
        public string id { get; set; }

        public string name { get; set; }
    }
}
