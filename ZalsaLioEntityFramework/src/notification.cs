/*
 * EF entity for a notification to a salesman about a resource, with type, text, date and a
 * nullable acknowledged time.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class notification
    {
        public int id { get; set; }
        public int? int_type { get; set; }
        public int? int_salesman { get; set; }
        public int? int_resource { get; set; }
        public DateTime? time_date { get; set; }
        public DateTime? time_acknowledged { get; set; }
        public string str_text { get; set; }
    }
}
