/*
 * Holds one vehicle record as a wide, flat set of settable properties. These cover name and
 * description, company, office and salesman ids, odometer and service intervals, coordinates and
 * GPS unit readings, image fields, three project fields, thirty custom integer and thirty custom
 * text slots, and an external id and system. It has no methods, so any validation and any meaning
 * of the flag and custom fields are kept elsewhere. A new instance has id 0 and every other
 * property null.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class vehicle
    {
        public int id { get; set; }
        public string str_name { get; set; }
        public string str_licenseplate { get; set; }
        public string str_brand { get; set; }
        public string str_model { get; set; }
        /// <summary>
        /// Model year is a string, so any text fits and sorting compares characters, not numbers.
        /// </summary>
        public string str_modelyear { get; set; }
        public Nullable<int> int_seats { get; set; }
        public string str_color { get; set; }
        public Nullable<int> int_fueltype { get; set; }
        public Nullable<int> int_hook { get; set; }
        public Nullable<int> int_type { get; set; }
        public Nullable<int> int_status { get; set; }
        public Nullable<int> int_category { get; set; }
        public Nullable<int> int_salesman { get; set; }
        public Nullable<int> int_company { get; set; }
        public Nullable<int> int_office { get; set; }
        public Nullable<int> int_deleted { get; set; }
        public string str_icon { get; set; }
        public string str_description { get; set; }
        public string str_comment { get; set; }
        /// <summary>
        /// The odometer reading is an int, while time_odometer, time_acquired and time_gpsinstalled
        /// are strings rather than DateTime. No date format is enforced, and ordering them compares
        /// text.
        /// </summary>
        public Nullable<int> int_odometer { get; set; }
        public string time_odometer { get; set; }
        public string time_acquired { get; set; }
        public Nullable<System.DateTime> time_created { get; set; }
        public Nullable<System.DateTime> time_modified { get; set; }
        public string str_gpsinstaller { get; set; }
        public string time_gpsinstalled { get; set; }
        public string str_gpsplacing { get; set; }
        public Nullable<int> int_gpsunit { get; set; }
        /// <summary>
        /// Latitude, longitude, timestamp, heading, speed, flags and received time repeat the same
        /// names and types as in tracking, but nothing here copies values between the two.
        /// </summary>
        public Nullable<decimal> dec_latitude { get; set; }
        public Nullable<decimal> dec_longitude { get; set; }
        public Nullable<System.DateTime> time_timestamp { get; set; }
        public Nullable<decimal> dec_heading { get; set; }
        public Nullable<decimal> dec_speed { get; set; }
        public Nullable<int> int_flags { get; set; }
        public Nullable<System.DateTime> time_received { get; set; }
        public Nullable<int> int_satellites { get; set; }
        public Nullable<int> int_gsmsignal { get; set; }
        /// <summary>
        /// int_voltage is an int, so a reading with a fraction cannot be stored without rounding or
        /// scaling elsewhere.
        /// </summary>
        public Nullable<int> int_voltage { get; set; }
        public Nullable<int> int_gpscategorybutton { get; set; }
        public string str_extension { get; set; }
        public string str_image_contenttype { get; set; }
        /// <summary>
        /// int_serviceinterval_km and int_serviceinterval_months are separate nullable ints, so
        /// either can be set without the other.
        /// </summary>
        public Nullable<int> int_serviceinterval_km { get; set; }
        public Nullable<int> int_serviceinterval_months { get; set; }
        public Nullable<decimal> dec_temperature { get; set; }
        /// <summary>
        /// int_vehicleflags is stored independently of int_flags above.
        /// </summary>
        public Nullable<int> int_vehicleflags { get; set; }
        /// <summary>
        /// These project fields are Nullable&lt;int&gt;, while supplierinvoice_line uses
        /// Nullable&lt;long&gt; for the same names.
        /// </summary>
        public Nullable<int> int_project0 { get; set; }
        public Nullable<int> int_project1 { get; set; }
        public Nullable<int> int_project2 { get; set; }
        /// <summary>
        /// The thirty integer slots, int_custom1 through int_custom30, are fixed properties rather
        /// than a collection, so code must name each slot and cannot reach them by index.
        /// </summary>
        public Nullable<int> int_custom1 { get; set; }
        public Nullable<int> int_custom2 { get; set; }
        public Nullable<int> int_custom3 { get; set; }
        public Nullable<int> int_custom4 { get; set; }
        public Nullable<int> int_custom5 { get; set; }
        public Nullable<int> int_custom6 { get; set; }
        public Nullable<int> int_custom7 { get; set; }
        public Nullable<int> int_custom8 { get; set; }
        public Nullable<int> int_custom9 { get; set; }
        public Nullable<int> int_custom10 { get; set; }
        public Nullable<int> int_custom11 { get; set; }
        public Nullable<int> int_custom12 { get; set; }
        public Nullable<int> int_custom13 { get; set; }
        public Nullable<int> int_custom14 { get; set; }
        public Nullable<int> int_custom15 { get; set; }
        public Nullable<int> int_custom16 { get; set; }
        public Nullable<int> int_custom17 { get; set; }
        public Nullable<int> int_custom18 { get; set; }
        public Nullable<int> int_custom19 { get; set; }
        public Nullable<int> int_custom20 { get; set; }
        public Nullable<int> int_custom21 { get; set; }
        public Nullable<int> int_custom22 { get; set; }
        public Nullable<int> int_custom23 { get; set; }
        public Nullable<int> int_custom24 { get; set; }
        public Nullable<int> int_custom25 { get; set; }
        public Nullable<int> int_custom26 { get; set; }
        public Nullable<int> int_custom27 { get; set; }
        public Nullable<int> int_custom28 { get; set; }
        public Nullable<int> int_custom29 { get; set; }
        public Nullable<int> int_custom30 { get; set; }
        /// <summary>
        /// The thirty text slots, str_customtext1 through str_customtext30, are likewise reachable
        /// only by name, and a null string and an empty string are distinct values here.
        /// </summary>
        public string str_customtext1 { get; set; }
        public string str_customtext2 { get; set; }
        public string str_customtext3 { get; set; }
        public string str_customtext4 { get; set; }
        public string str_customtext5 { get; set; }
        public string str_customtext6 { get; set; }
        public string str_customtext7 { get; set; }
        public string str_customtext8 { get; set; }
        public string str_customtext9 { get; set; }
        public string str_customtext10 { get; set; }
        public string str_customtext11 { get; set; }
        public string str_customtext12 { get; set; }
        public string str_customtext13 { get; set; }
        public string str_customtext14 { get; set; }
        public string str_customtext15 { get; set; }
        public string str_customtext16 { get; set; }
        public string str_customtext17 { get; set; }
        public string str_customtext18 { get; set; }
        public string str_customtext19 { get; set; }
        public string str_customtext20 { get; set; }
        public string str_customtext21 { get; set; }
        public string str_customtext22 { get; set; }
        public string str_customtext23 { get; set; }
        public string str_customtext24 { get; set; }
        public string str_customtext25 { get; set; }
        public string str_customtext26 { get; set; }
        public string str_customtext27 { get; set; }
        public string str_customtext28 { get; set; }
        public string str_customtext29 { get; set; }
        public string str_customtext30 { get; set; }
        /// <summary>
        /// str_external_id and str_external_system are independent strings, and nothing here
        /// requires one when the other is set.
        /// </summary>
        public string str_external_id { get; set; }
        public string str_external_system { get; set; }
    }
}
