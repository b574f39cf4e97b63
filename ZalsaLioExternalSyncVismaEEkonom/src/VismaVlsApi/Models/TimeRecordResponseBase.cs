/*
 * Reply to every Add call, holding the returned Id.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models
{
    public class TimeRecordResponseBase
    {
        public string Id { get; set; }
    }
}
