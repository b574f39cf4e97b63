/*
 * Maps a schedule row as a plain Entity Framework entity, with nullable columns beside its id key;
 * it has no Table attribute, so its table name follows Entity Framework's naming convention.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class schedule
    {
        public int id { get; set; }
        public string str_name { get; set; }
        public string str_comment { get; set; }
        public int? int_type { get; set; }
        public int? int_category { get; set; }
        public int? int_salesman { get; set; }
        public int? int_run { get; set; }
        public int? int_flags { get; set; }
        public int? int_deleted { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
        public string str_freetextsearch { get; set; }
        public int? int_group { get; set; }

    }
}
