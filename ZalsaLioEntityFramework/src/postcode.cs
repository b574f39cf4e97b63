/*
 * EF entity for a postcode row holding a street with from and to values, city and regional codes.
 */
namespace ZalsaLio.EntityFramework
{
    public class postcode
    {
        public string str_street { get; set; }
        public string str_street_from { get; set; }
        public string str_street_to { get; set; }
        /// <summary>
        /// int_postcode is an int, so a leading zero in a postcode is not kept.
        /// </summary>
        public int int_postcode { get; set; }
        public string str_city { get; set; }
        public string str_lkf_code { get; set; }
        public string str_lan { get; set; }
        public string str_kommun { get; set; }
        public int int_id { get; set; }
    }
}
