/*
 * Project reference on an Order, holding its name and numeric id.
 */
namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class Project {
        public string name { get; set; }
        public int id { get; set; }
    }
}
