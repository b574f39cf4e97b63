/*
 * Plain EF entity for an info row: a sortable, optionally hidden named entry with an access
 * string, an icon and timestamps.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class info
    {
        public int id { get; set; }
        public int? int_sort { get; set; }
        public string str_name { get; set; }
        public string str_access { get; set; }
        public string str_icon { get; set; }
        public int? int_hidden { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
    }
}
