/*
 * Holds a decimal latitude and longitude; the trip export sends zero for any missing value.
 */
namespace ZalsaLio.ExternalSync.Ordrestyring.Api;

public class Point
{
    public decimal Latitude { get; set; }
    public decimal Longitude { get; set; }
}
