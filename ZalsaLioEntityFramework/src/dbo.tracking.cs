/*
 * Holds one row of coordinates, heading, speed, status, flags and resource, button and salesman
 * ids, plus five separate timestamps. It is data only, so a new instance has id 0 and every other
 * value null.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class tracking
    {
        public int id { get; set; }
        public Nullable<int> int_resourcetype { get; set; }
        public Nullable<int> int_resource { get; set; }
        public Nullable<int> int_button { get; set; }
        public Nullable<int> int_salesman { get; set; }
        public Nullable<int> int_status { get; set; }
        public Nullable<int> int_sessionid { get; set; }
        public string str_ip { get; set; }
        public string str_comment { get; set; }
        public Nullable<System.DateTime> time_created { get; set; }
        public Nullable<System.DateTime> time_modified { get; set; }
        public Nullable<System.DateTime> time_finished { get; set; }
        /// <summary>
        /// Latitude and longitude are decimals, so a value such as 59.3293 keeps its digits
        /// exactly. The class does not check their ranges.
        /// </summary>
        public Nullable<decimal> dec_latitude { get; set; }
        public Nullable<decimal> dec_longitude { get; set; }
        public Nullable<System.DateTime> time_timestamp { get; set; }
        public Nullable<decimal> dec_heading { get; set; }
        public Nullable<decimal> dec_speed { get; set; }
        public Nullable<int> int_flags { get; set; }
        public Nullable<System.DateTime> time_received { get; set; }
    }
}
