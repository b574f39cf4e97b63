/*
 * A user listed with its expanded manager; Manager is null when none is returned.
 */
namespace ZalsaLio.ExternalSync.MicrosoftEntra.Api.Models
{
    public class UserManagerManagerModel
    {
        public string Id { get; set; }
    }

    public class UserManagerModel
    {
        public string Id { get; set; }
        public UserManagerManagerModel Manager { get; set; }
    }
}
