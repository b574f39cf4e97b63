/*
 * Identifier and string value pair listed in a user's properties.
 */
namespace ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi
{
	public class Property
	{
		public int propertyId { get; set; }
		public string propertyValue { get; set; }
	}
}
