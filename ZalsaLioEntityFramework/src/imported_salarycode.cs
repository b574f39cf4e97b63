using System;

namespace ZalsaLio.EntityFramework
{
    /// <summary>
    /// Table for importing data into table t_actioncode (Salary code)
    /// </summary>
    public class imported_salarycode
    {
        public int id { get; set; }
        public string str_code { get; set; }
        public string str_description { get; set; }
        public int? int_nodelete { get; set; }
        /// <summary>
        /// A nullable int rather than bool, so null and any integer can be stored. No range is
        /// enforced.
        /// </summary>
        public int? int_regulartime { get; set; }
        public Guid? guid_id { get; set; }
        public string str_unit { get; set; }
        public int? int_company { get; set; }
    }
}
