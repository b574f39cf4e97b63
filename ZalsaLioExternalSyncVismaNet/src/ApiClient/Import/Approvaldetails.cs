/*
 * Pairs an attachment identifier with a free-text comment, both strings.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    public class Approvaldetails
    {
        public string attachmentID { get; set; }
        public string comment { get; set; }
    }
}
