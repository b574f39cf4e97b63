/*
 * Contact reference on an Order, holding a name, a numeric id and an email address.
 */
namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class Contact {
        public string name { get; set; }
        public int id { get; set; }
        public string email { get; set; }
    }
}
