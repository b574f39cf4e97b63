/*
 * A plain entity class for one history record, mapped by convention or context configuration since
 * it has no attributes.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class history
    {
        public int id { get; set; }
        public Nullable<int> int_salesman { get; set; }
        public string str_name { get; set; }
        public string str_script { get; set; }
        public string str_querystring { get; set; }
        /// <summary>
        /// A nullable byte, so values are limited to 0 through 255, and a larger int cannot be
        /// assigned without a cast.
        /// </summary>
        public Nullable<byte> int_returnpoint { get; set; }
        public string str_description { get; set; }
        public Nullable<int> int_hidden { get; set; }
        public Nullable<int> int_resourceid { get; set; }
        public Nullable<int> int_tab { get; set; }
        public Nullable<int> int_sessionid { get; set; }
    }
}
