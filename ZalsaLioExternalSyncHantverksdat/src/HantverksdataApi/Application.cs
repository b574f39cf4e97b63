/*
 * Data shape for one application entry listed on a Hantverksdata user.
 */
namespace ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi
{
	public class Application
	{
		public int appId { get; set; }
		public string applicationName { get; set; }
		public string applicationDescription { get; set; }
	}
}
