/*
 * EF entity for a message with author, flags, subject and body, sent and due times, and a deleted
 * marker held as an integer.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class message
    {
        public int id { get; set; }
        public int? int_author { get; set; }
        public int? int_flags { get; set; }
        public string str_subject { get; set; }
        public string str_message { get; set; }
        public DateTime? time_sent { get; set; }
        public DateTime? time_due { get; set; }
        public int? int_deleted { get; set; }
    }
}
