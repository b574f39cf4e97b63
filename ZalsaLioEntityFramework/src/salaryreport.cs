/*
 * Defines the salaryreport entity as nullable columns with no behaviour. time_period is a string
 * while time_created and time_modified are DateTime?, so the period cannot be compared with them
 * directly.
 */
namespace ZalsaLio.EntityFramework
{
    #region Imports

    using System;

    #endregion

    public class salaryreport
    {
        public int id { get; set; }
        public Nullable<int> int_salesman { get; set; }
        public Nullable<int> int_status { get; set; }
        public string time_period { get; set; }
        public Nullable<System.DateTime> time_created { get; set; }
        public Nullable<System.DateTime> time_modified { get; set; }
        public Nullable<int> int_reporttype { get; set; }
        public Nullable<int> int_nextattester { get; set; }
    }
}
