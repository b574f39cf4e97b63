/*
 * Maps the external_sync_config table, one row per synchronisation setting. The class has no
 * Column attributes, so each property maps to the column of the same name, and id is the key by
 * convention. It holds no logic; every value is stored and returned exactly as the database holds
 * it.
 */
using System;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework
{
    [Table("external_sync_config")]
    public class ExternalSyncConfig
    {
        public int id { get; set; }
        public int? int_company { get; set; }
        public int? int_resourcetype { get; set; }
        public int? int_status { get; set; }
        public int? int_activity { get; set; }
        public DateTime? time_sync { get; set; }
        /// <summary>
        /// str_parameter1 to str_parameter20 are untyped text. The code reading each configuration
        /// must give them meaning and parse them.
        /// </summary>
        public string str_synckey { get; set; }
        public string str_parameter1 { get; set; }
        public int? int_group { get; set; }
        public string str_name { get; set; }
        public string str_parameter2 { get; set; }
        public string str_parameter3 { get; set; }
        public string str_parameter4 { get; set; }
        public string str_parameter5 { get; set; }
        public string str_parameter6 { get; set; }
        public string str_parameter7 { get; set; }
        public string str_parameter8 { get; set; }
        public int? int_priority { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
        public DateTime? time_lastrun { get; set; }
        public int? int_interval { get; set; }
        /// <summary>
        /// The four start and resync window fields are strings, not DateTime. Entity Framework does
        /// no conversion, so any format checking is left to the code that reads them.
        /// </summary>
        public string time_startafter { get; set; }
        public string time_startbefore { get; set; }
        public string time_resyncafter { get; set; }
        public string time_resyncbefore { get; set; }
        public int? int_resyncinterval { get; set; }
        public DateTime? time_lastresync { get; set; }
        public string str_parameter9 { get; set; }
        public string str_parameter10 { get; set; }
        public DateTime? time_lastruncompleted { get; set; }
        public int? int_total_units { get; set; }
        public int? int_processed_units { get; set; }
        public string str_parameter11 { get; set; }
        /// <summary>
        /// Stored as a plain nullable integer; this class puts no range or format on it.
        /// </summary>
        public int? int_weekdays { get; set; }
        public string str_metadata { get; set; }
        public string str_parameter12 { get; set; }
        public string str_parameter13 { get; set; }
        public string str_parameter14 { get; set; }
        public string str_parameter15 { get; set; }
        public string str_parameter16 { get; set; }
        public string str_parameter17 { get; set; }
        public string str_parameter18 { get; set; }
        public string str_parameter19 { get; set; }
        public string str_parameter20 { get; set; }
        public string str_syncerror { get; set; }
    }
}
