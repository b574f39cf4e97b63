/*
 * Role reference with a name and an id, used by User and Product.
 */
namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class Role {
        public string name { get; set; }
        public int id { get; set; }
    }
}
