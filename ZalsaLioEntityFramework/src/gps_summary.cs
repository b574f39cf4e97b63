/*
 * A plain entity class for one gps_summary record, mapped by convention or context configuration.
 * It holds start and stop points as pairs of gps ids (long, matching gps.id), along with
 * timestamps, addresses and coordinates. It also has string fields for date, times, weekday and
 * duration. Only id, time_created and time_modified are non-nullable.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class gps_summary
    {
        public int id { get; set; }
        public Nullable<int> int_resourcetype { get; set; }
        public Nullable<int> int_resource { get; set; }
        public Nullable<long> int_gps_start { get; set; }
        public Nullable<long> int_gps_stop { get; set; }
        public Nullable<System.DateTime> time_start { get; set; }
        public Nullable<System.DateTime> time_stop { get; set; }
        public string str_address_start { get; set; }
        public string str_address_stop { get; set; }
        public Nullable<decimal> dec_distance { get; set; }
        public Nullable<int> int_odometer { get; set; }
        public Nullable<int> int_category { get; set; }
        public string str_comment { get; set; }
        public Nullable<decimal> dec_latitude_start { get; set; }
        public Nullable<decimal> dec_longitude_start { get; set; }
        public Nullable<decimal> dec_latitude_stop { get; set; }
        public Nullable<decimal> dec_longitude_stop { get; set; }
        public Nullable<int> int_salesman { get; set; }
        /// <summary>
        /// Duration, date and start and stop times are strings, so EF stores whatever text callers
        /// format and does no time arithmetic.
        /// </summary>
        public string str_duration { get; set; }
        public Nullable<decimal> dec_rounddistance { get; set; }
        public Nullable<System.DateTime> time_local_start { get; set; }
        public Nullable<System.DateTime> time_local_stop { get; set; }
        public Nullable<int> int_odometer_after { get; set; }
        public string time_date { get; set; }
        public Nullable<int> int_avgspeed { get; set; }
        public string time_starttime { get; set; }
        public string time_stoptime { get; set; }
        public string str_weekday { get; set; }
        public Nullable<int> int_joinreference { get; set; }
        /// <summary>
        /// The custom addresses sit beside str_address_start and str_address_stop as separate
        /// columns, so neither pair overwrites the other.
        /// </summary>
        public string str_address_start_custom { get; set; }
        public string str_address_stop_custom { get; set; }
        public Nullable<int> int_joined { get; set; }
        public Nullable<int> int_workorder { get; set; }
        public Nullable<int> int_processed_fee { get; set; }
        public Nullable<decimal> dec_charge { get; set; }
        /// <summary>
        /// A non-nullable DateTime: if it is left unset, a new instance writes DateTime.MinValue,
        /// which some database date types reject.
        /// </summary>
        public System.DateTime time_created { get; set; }
        public System.DateTime time_modified { get; set; }
        public string str_external_id { get; set; }
        public string str_external_system { get; set; }
    }
}
