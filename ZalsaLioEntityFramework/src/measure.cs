/*
 * EF entity for one measurement tied to a resource by type and id, with position, accuracy,
 * measure type, a numeric and a text value, and a comment.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class measure
    {
        public int id { get; set; }
        public int? int_resourcetype { get; set; }
        public int? int_resource { get; set; }
        public int? int_salesman { get; set; }
        public DateTime? time_timestamp { get; set; }
        /// <summary>
        /// Latitude and longitude are decimal? columns rather than a spatial type, unlike
        /// GeoShape's DbGeography.
        /// </summary>
        public decimal? dec_latitude { get; set; }
        public decimal? dec_longitude { get; set; }
        public int? int_accuracy { get; set; }
        public int? int_measuretype { get; set; }
        public decimal? dec_value { get; set; }
        public string str_value { get; set; }
        public string str_comment { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
        public int? int_deleted { get; set; }
    }
}
