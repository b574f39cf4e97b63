/*
 * Feature record with an id, a name and a tag, listed on a user.
 */
namespace ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi
{
	public class Feature
	{
		public int featureId { get; set; }
		public string name { get; set; }
		public string tag { get; set; }
	}
}
