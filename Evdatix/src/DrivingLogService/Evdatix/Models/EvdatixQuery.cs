/*
 * Request body that `CalculateEvdatix` fills and serializes with `JsonSerializer.Serialize`. With
 * no attributes, the property names are written as the JSON keys exactly as spelled, and
 * `Waypointlist` becomes an array of `Latitude`/`Longitude`/`Time` objects.
 */
using Evdatix.Models;
using Evdatix.Extensions;
using System.Collections.Generic;
 
namespace DrivingLogService.Evdatix.Models
{
    internal class EvdatixQuery
    {
        public IEnumerable<CoordinateWithOffset> Waypointlist { get; set; } 
        /// <summary>
        /// Filled as zero-padded text, for example month 3 and day 5 give "03" and "05".
        /// </summary>
        public string Dato_yyyymmdd { get; set; }
        public string Tidspunkt_hhmm { get; set; }
        public int Bilsize { get; set; }
        public int Litenbiltype { get; set; }
        public int Storbiltype { get; set; }
        public string Billengdeunder { get; set; }
        public int Retur { get; set; }
        public int Tidsreferanser { get; set; }
    }
}
