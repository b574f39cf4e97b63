/*
 * A plain entity class for one gps_fee_waypoint record with no mapping attributes, so its property
 * names must match the columns under the context's conventions.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class gps_fee_waypoint
    {
        public int id { get; set; }
        public Nullable<int> int_gps_fee { get; set; }
        public Nullable<int> int_number { get; set; }
        public string str_name { get; set; }
        public string str_direction { get; set; }
        /// <summary>
        /// The heading appears twice, as str_heading text and as the nullable int int_heading. The
        /// two are stored independently, with no conversion between them.
        /// </summary>
        public string str_heading { get; set; }
        public string str_cpid { get; set; }
        public Nullable<int> int_lane { get; set; }
        public Nullable<decimal> dec_latitude { get; set; }
        public Nullable<decimal> dec_longitude { get; set; }
        public Nullable<int> int_heading { get; set; }
        public Nullable<int> int_checkpoint_group { get; set; }
        public Nullable<int> int_checkpoint_tresholdwindow_minutes { get; set; }
        /// <summary>
        /// The longitude and latitude as they were imported.
        /// </summary>
        public Nullable<decimal> dec_imported_longitude { get; set; }
        /// <summary>
        /// The latitude counterpart of dec_imported_longitude, held apart from dec_latitude so the
        /// imported and current values can differ.
        /// </summary>
        public Nullable<decimal> dec_imported_latitude { get; set; }
        public string str_external_system { get; set; }
        public string str_external_reference { get; set; }
    }
}
