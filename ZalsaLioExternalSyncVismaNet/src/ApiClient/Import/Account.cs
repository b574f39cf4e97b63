/*
 * Holds an account's type, number, description and two external codes as plain strings.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    public class Account
    {
        public string type { get; set; }
        public string externalCode1 { get; set; }
        public string externalCode2 { get; set; }
        public string number { get; set; }
        public string description { get; set; }
    }
}
