/*
 * Holds one imported profit-centre row with a code, a name, timestamps and integer flags; only id
 * is non-nullable.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    /// <summary>
    /// Table for importing data into table t_profitcentre (account settings)
    /// </summary>
    public class imported_profitcentre
    {
        public int id { get; set; }
        public int? int_company { get; set; }
        public string str_code { get; set; }
        public string str_name { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
        public int? int_nodelete { get; set; }
        public Guid? guid_id { get; set; }
        /// <summary>
        /// int_inactive and int_nodelete are nullable integers rather than bools, so null, 0 and
        /// other values all stay distinct.
        /// </summary>
        public int? int_inactive { get; set; }
    }
}
