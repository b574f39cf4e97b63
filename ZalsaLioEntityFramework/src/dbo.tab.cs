/*
 * Describes one tab by name, list name, sort order, access strings, parameters and badge URL, with
 * nullable integer flags for default, mobile and web. It holds data only.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class tab
    {
        public int id { get; set; }
        public string str_name { get; set; }
        public string str_listname { get; set; }
        public Nullable<int> int_sort { get; set; }
        /// <summary>
        /// Read and write access are two separate strings, str_access and str_access_write, and
        /// nothing here keeps them consistent.
        /// </summary>
        public string str_access { get; set; }
        public string str_parameters { get; set; }
        public Nullable<int> int_default { get; set; }
        public Nullable<System.DateTime> time_created { get; set; }
        public Nullable<System.DateTime> time_modified { get; set; }
        public string str_badgeurl { get; set; }
        public Nullable<int> int_mobile { get; set; }
        public Nullable<int> int_web { get; set; }
        public string str_access_write { get; set; }
    }
}
