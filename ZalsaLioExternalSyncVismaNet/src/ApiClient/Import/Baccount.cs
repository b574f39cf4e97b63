/*
 * Identifies a business account by numeric internal id, number and name.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    public class Baccount
    {
        public int internalId { get; set; }
        public string number { get; set; }
        public string name { get; set; }
    }
}
