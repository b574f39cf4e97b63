/*
 * User group record with an id, a name and a numeric value, nested in User.
 */
namespace ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi
{
	public class Group
	{
		public int groupId { get; set; }
		public string groupName { get; set; }
		public int groupValue { get; set; }
	}
}
