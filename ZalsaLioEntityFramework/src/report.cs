/*
 * Defines the report entity as a flat set of nullable columns with no methods. It holds name,
 * script and query text, an owner id, three timestamps, counters for rows, columns and size, and
 * several int? flags.
 */
namespace ZalsaLio.EntityFramework
{
    #region Imports

    using System;

    #endregion

    public class report
    {
        public int id { get; set; }
        public string str_name { get; set; }
        public string str_script { get; set; }
        public string str_query { get; set; }
        public Nullable<int> int_salesman { get; set; }
        /// <summary>
        /// All three timestamps are DateTime?, so a null in any of them is a valid state the reader
        /// must handle.
        /// </summary>
        public Nullable<System.DateTime> time_requested { get; set; }
        public Nullable<System.DateTime> time_executed { get; set; }
        public Nullable<System.DateTime> time_completed { get; set; }
        public Nullable<int> int_notified { get; set; }
        public Nullable<int> int_status { get; set; }
        public Nullable<int> int_rows { get; set; }
        public Nullable<int> int_size { get; set; }
        public string str_folder { get; set; }
        public Nullable<int> int_deleted { get; set; }
        public Nullable<int> int_cols { get; set; }
        public Nullable<int> int_schedule_history { get; set; }
        public Nullable<int> int_postprocess { get; set; }
        public Nullable<int> int_parent { get; set; }
        public string str_name_origin { get; set; }
    }
}
