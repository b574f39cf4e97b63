/*
 * Company record attached to a user, holding its customer number, country code, category and array
 * of subdivisions.
 */
namespace ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi
{
	public class Company
	{
		public int companyId { get; set; }
		public string companyName { get; set; }
		public int customerNumber { get; set; }
		public string countryCode { get; set; }
		public int categoryId { get; set; }
		public Category category { get; set; }
		public Subdivision[] subdivisions { get; set; }
	}
}
