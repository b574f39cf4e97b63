/*
 * User reference on orders and files, with a role, name and email.
 */
namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class User {
        public int id { get; set; }
        public string name { get; set; }
        public Role role { get; set; }
        public string email { get; set; }
    }
}
