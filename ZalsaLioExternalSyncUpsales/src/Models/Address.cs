/*
 * One entry of an Account's addresses list; every field, zipcode included, is a string.
 */
namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class Address {
        public string type { get; set; }
        public string address { get; set; }
        public string zipcode { get; set; }
        public string state { get; set; }
        public string city { get; set; }
        public string country { get; set; }
    }
}
