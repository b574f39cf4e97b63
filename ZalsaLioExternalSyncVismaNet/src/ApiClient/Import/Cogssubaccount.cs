/*
 * Holds the id and description of the subaccount behind cogsSubaccount.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    public class Cogssubaccount
    {
        public string id { get; set; }
        public string description { get; set; }
    }
}
