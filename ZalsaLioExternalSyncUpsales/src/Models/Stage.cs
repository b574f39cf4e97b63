/*
 * Order stage reference, holding the stage name and numeric id.
 */
namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class Stage {
        public string name { get; set; }
        public int id { get; set; }
    }
}
