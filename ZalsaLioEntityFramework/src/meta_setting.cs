/*
 * EF entity holding one setting as a property name and a string value, with a field type number, a
 * description and timestamps.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class meta_setting
    {
        public int id { get; set; }
        public string str_property { get; set; }
        public string str_value { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
        public int? int_fieldtype { get; set; }
        public string str_description { get; set; }
    }
}
