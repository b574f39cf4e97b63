/*
 * Maps a captured signature: the bytes in bin_signature with their content type, the signer's name
 * and email, and the resource type and id it belongs to.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class signature
    {
        public int id { get; set; }
        public int? int_resourcetype { get; set; }
        public int? int_resource { get; set; }
        public int? int_salesman { get; set; }
        public byte[] bin_signature { get; set; }
        public string str_name { get; set; }
        public string str_email { get; set; }
        public DateTime? time_created { get; set; }
        public string str_signature_contenttype { get; set; }
    }
}
