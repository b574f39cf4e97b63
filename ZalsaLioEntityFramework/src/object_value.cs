/*
 * EF entity for one value of a property, linked by int_property, with a number, name, CSS class,
 * sort order, optional parent, access string, icon and XML data.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class object_value
    {
        public int id { get; set; }
        public int? int_property { get; set; }
        public int? int_no { get; set; }
        /// <summary>
        /// PreInvoiceLineManual.Create copies str_name from one of these into a line's str_unit.
        /// </summary>
        public string str_name { get; set; }
        public string str_cssclass { get; set; }
        public int? int_sort { get; set; }
        public int? int_parent { get; set; }
        public string str_parameter { get; set; }
        public string str_access { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
        public string str_icon { get; set; }
        public string str_xmldata { get; set; }
    }
}
