/*
 * Links an alternate id and type to a Baccount, with a description and uom text.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    public class Crossreference
    {
        public string alternateType { get; set; }
        public Baccount bAccount { get; set; }
        public string alternateID { get; set; }
        public string description { get; set; }
        public string uom { get; set; }
    }
}
