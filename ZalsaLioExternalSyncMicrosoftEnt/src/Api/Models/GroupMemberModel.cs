/*
 * A group member read with $select=id; only its id is kept.
 */
namespace ZalsaLio.ExternalSync.MicrosoftEntra.Api.Models
{
    public class GroupMemberModel
    {
        public string Id { get; set; }
    }
}
