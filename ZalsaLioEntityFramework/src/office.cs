/*
 * EF entity for an office with address, telephone and telefax numbers, an otpmobile string, a sort
 * index and timestamps.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class office
    {
        public int id { get; set; }
        public string str_name { get; set; }
        public string str_address1 { get; set; }
        public string str_address2 { get; set; }
        public string str_postcode { get; set; }
        public string str_city { get; set; }
        public string str_telephone { get; set; }
        public string str_telefax { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
        /// <summary>
        /// The four min and max latitude and longitude columns describe a rectangle. Nothing in
        /// this class keeps each min below its max.
        /// </summary>
        public decimal? dec_lat_min { get; set; }
        public decimal? dec_lng_min { get; set; }
        public decimal? dec_lat_max { get; set; }
        public decimal? dec_lng_max { get; set; }
        public string str_otpmobile { get; set; }
        public int? int_sortindex { get; set; }
    }
}
