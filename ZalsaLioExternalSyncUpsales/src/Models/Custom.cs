/*
 * Custom field entry keyed by fieldId, with its value always held as a string.
 */
namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class Custom {
        public int fieldId { get; set; }
        public string value { get; set; }
    }
}
