/*
 * Client reference used on orders and files, with its id, name and users.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class Client {
        public string name { get; set; }
        public int id { get; set; }
        public List<User> users { get; set; }
    }
}
