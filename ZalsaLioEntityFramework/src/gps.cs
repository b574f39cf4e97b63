/*
 * A plain entity class for one gps record. It carries no Table or Column attributes, so its table
 * name and column mapping come from conventions or context configuration, and property names must
 * match the columns.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class gps
    {
        /// <summary>
        /// Typed long, matching the long type of gps_fee_passage.int_gps and of
        /// gps_summary.int_gps_start and int_gps_stop.
        /// </summary>
        public long id { get; set; }
        public Nullable<int> int_resource { get; set; }
        public Nullable<decimal> dec_latitude { get; set; }
        public Nullable<decimal> dec_longitude { get; set; }
        public Nullable<System.DateTime> time_timestamp { get; set; }
        public Nullable<decimal> dec_heading { get; set; }
        public Nullable<decimal> dec_speed { get; set; }
        public Nullable<int> int_resourcetype { get; set; }
        public Nullable<int> int_salesman { get; set; }
        public Nullable<int> int_flags { get; set; }
        public Nullable<int> int_workorder { get; set; }
        public Nullable<int> int_processed { get; set; }
        public Nullable<System.DateTime> time_received { get; set; }
        public Nullable<int> int_satellites { get; set; }
        public Nullable<int> int_gsmsignal { get; set; }
        public Nullable<int> int_voltage { get; set; }
        public Nullable<decimal> dec_temperature { get; set; }
        public string str_badge { get; set; }
        public Nullable<int> int_speedlimit { get; set; }
    }
}
