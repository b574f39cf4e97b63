/*
 * Holds type, number and description strings for the account Accountinformation exposes as
 * cogsAccount.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    public class Cogsaccount
    {
        public string type { get; set; }
        public string number { get; set; }
        public string description { get; set; }
    }
}
