/*
 * EF entity for a page of a document that stores both HTML and plain-text content, an optional
 * parent page, a salesman, separate read and write access strings and a deleted marker.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class page
    {
        public int id { get; set; }
        public int? int_document { get; set; }
        public string str_name { get; set; }
        public string str_htmlcontent { get; set; }
        public string str_plaincontent { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
        public int? int_salesman { get; set; }
        public int? int_parent { get; set; }
        public string str_access_read { get; set; }
        public string str_access_write { get; set; }
        public int? int_deleted { get; set; }
    }
}
