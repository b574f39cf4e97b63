/*
 * Identifies a country by a text id and a display name.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    public class Country
    {
        public string id { get; set; }
        public string name { get; set; }
    }
}
