using System;

namespace ZalsaLio.EntityFramework
{
    /// <summary>
    /// Table for importing data into table t_keys (time reporting)
    /// </summary>
    public class imported_keys
    {
        /// <summary>
        /// The only required column. Unlike most of these tables, there is no company column.
        /// </summary>
        public int id { get; set; }
        public string key_id { get; set; }
        public string rfid { get; set; }
        public Guid? guid_id { get; set; }
    }
}
