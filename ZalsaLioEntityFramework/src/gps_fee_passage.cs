/*
 * A plain entity class for one gps_fee_passage record, mapped by convention or context
 * configuration since it has no attributes. Its int_gps and int_gps_summary fields match the key
 * types of gps (long) and gps_summary (int), though no navigation properties link them.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class gps_fee_passage
    {
        public int id { get; set; }
        public Nullable<int> int_gps_fee { get; set; }
        public Nullable<int> int_resourcetype { get; set; }
        public Nullable<int> int_resource { get; set; }
        public Nullable<int> int_gps_fee_waypoint { get; set; }
        public string str_name { get; set; }
        public Nullable<int> int_category { get; set; }
        public Nullable<decimal> dec_latitude { get; set; }
        public Nullable<decimal> dec_longitude { get; set; }
        public Nullable<decimal> dec_heading { get; set; }
        public Nullable<decimal> dec_speed { get; set; }
        public Nullable<System.DateTime> time_timestamp { get; set; }
        public Nullable<System.DateTime> time_local_timestamp { get; set; }
        public Nullable<decimal> dec_charge { get; set; }
        public Nullable<long> int_gps { get; set; }
        public Nullable<int> int_gps_summary { get; set; }
        /// <summary>
        /// The daily maximum, accumulated and limited charges are separate stored columns. Nothing
        /// in this class computes one from another, so each must be set explicitly.
        /// </summary>
        public Nullable<decimal> dec_daily_maxcharge { get; set; }
        public Nullable<decimal> dec_daily_charge_accumulated { get; set; }
        public Nullable<decimal> dec_charge_limited { get; set; }
        public Nullable<int> int_tresholdwindow_minutes { get; set; }
        public Nullable<int> int_checkpoint_group { get; set; }
        public Nullable<int> int_checkpoint_tresholdwindow_minutes { get; set; }
        public Nullable<decimal> dec_charge_checkpoint { get; set; }
    }
}
