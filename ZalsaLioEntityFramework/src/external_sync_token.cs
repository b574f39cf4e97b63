/*
 * Plain row class keyed by id by convention; a context that removes pluralising, as Entities does,
 * maps it to a table named after the class.
 */
using System.ComponentModel.DataAnnotations.Schema;
using System;

namespace ZalsaLio.EntityFramework
{
    public class external_sync_token
    {
        public int id { get; set; }
        public Nullable<int> int_company { get; set; }
        public string str_name { get; set; }
        public string str_data { get; set; }
        public Nullable<System.DateTime> time_created { get; set; }
        public Nullable<System.DateTime> time_modified { get; set; }
    }
}
