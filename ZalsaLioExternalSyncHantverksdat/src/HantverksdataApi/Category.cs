/*
 * Company category identifier and name, nested inside a Company record.
 */
namespace ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi
{
	public class Category
	{
		public int companyCategoryId { get; set; }
		public string companyCategoryName { get; set; }
	}
}
