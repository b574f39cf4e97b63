/*
 * A plain entity class with no mapping attributes, so the table and columns come from conventions
 * or context configuration; its start time is held as text, not as a time type.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class gps_fee_charge
    {
        public int id { get; set; }
        public Nullable<int> int_gps_fee { get; set; }
        public Nullable<int> int_weekdays { get; set; }
        public string str_starttime { get; set; }
        public Nullable<decimal> dec_charge { get; set; }
        public Nullable<int> int_gps_waypoint { get; set; }
        public Nullable<int> int_pricelist { get; set; }
    }
}
