/*
 * Holds one customer attribute as its id, its value and a description text.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    public class CustomerAttribute {
        public string id { get; set; }

        public string value { get; set; }

        public string description { get; set; }
    }
}
