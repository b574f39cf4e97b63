/*
 * Holds an identifier paired with a shape written as well-known text.
 */
namespace ZalsaLio.Core.Types.Geofencing
{
	public class GeoShape
	{
		public string GeoShapeIdentifier { get; set; }
		public string GeoShapeAsWkt { get; set; }
	}
}
