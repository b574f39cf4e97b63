/*
 * Maps one row of the geoshape table to an EF entity that pairs an identifier and an optional
 * resource reference with a spatial shape, a source URL and two timestamps.
 */
using System;
using System.Data.Entity.Spatial;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework
{
    [Table("geoshape")]
    public class GeoShape
    {
        [Key]
        public int Id { get; set; }
        [Column("str_identifier")]
        public string Identifier { get; set; }
        /// <summary>
        /// DbGeography is EF's type for round-earth spatial values, so shapes are on the earth's
        /// surface rather than a flat plane.
        /// </summary>
        [Column("geo_shape")]
        public DbGeography GeographyShape { get; set; }
        [Column("int_resource")]
        public int? ResourceId { get; set; }
        [Column("int_resourcetype")]
        public int? ResourceType { get; set; }
        /// <summary>
        /// Created and Modified are non-nullable, so an unset value saves as DateTime's default
        /// instead of null.
        /// </summary>
        [Column("time_created")]
        public DateTime Created { get; set; }
        [Column("time_modified")]
        public DateTime Modified { get; set; }
        [Column("str_sourceurl")]
        public string SourceUrl { get; set; }
    }
}
