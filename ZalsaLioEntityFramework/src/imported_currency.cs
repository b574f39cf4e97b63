/*
 * A plain entity class for one imported_currency record, mapped without attributes. It has an int
 * id key, a string code, nullable timestamps, int_nodelete and guid_id.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class imported_currency
    {
        public int id { get; set; }
        public Nullable<int> int_company { get; set; }
        public string str_code { get; set; }
        public Nullable<System.DateTime> time_created { get; set; }
        public Nullable<System.DateTime> time_modified { get; set; }
        public Nullable<int> int_nodelete { get; set; }
        public Nullable<System.Guid> guid_id { get; set; }
    }
}
