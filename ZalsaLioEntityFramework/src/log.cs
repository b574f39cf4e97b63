/*
 * EF entity for a log row that records the session, salesman, script name and details, the subject
 * table and id, and a timestamp.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class log
    {
        public int id { get; set; }
        public int? int_sessionid { get; set; }
        public int? int_salesman { get; set; }
        public string str_scriptname { get; set; }
        public string str_details { get; set; }
        public string str_subjecttable { get; set; }
        public int? int_subjectid { get; set; }
        public DateTime? time_timestamp { get; set; }
    }
}
