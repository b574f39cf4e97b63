/*
 * A plain entity class for one holiday record, with its date as a nullable DateTime and no mapping
 * attributes.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class holiday
    {
        public int id { get; set; }
        public string str_holidayname { get; set; }
        public Nullable<System.DateTime> time_holidaydate { get; set; }
        public Nullable<System.DateTime> time_created { get; set; }
        public Nullable<System.DateTime> time_modified { get; set; }
    }
}
