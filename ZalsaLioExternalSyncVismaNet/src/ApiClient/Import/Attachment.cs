/*
 * Names an attachment by name and id, with an integer revision.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    public class Attachment
    {
        public string name { get; set; }
        public string id { get; set; }
        public int revision { get; set; }
    }
}
