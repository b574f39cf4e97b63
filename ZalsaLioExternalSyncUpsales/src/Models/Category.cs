/*
 * Product category reference, holding a name and a numeric id.
 */
namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class Category {
        public string name { get; set; }
        public int id { get; set; }
    }
}
