/*
 * Endpoint record on a user. Its system property is typed by this namespace's own System class,
 * not by the System namespace.
 */
namespace ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi
{
	public class Endpoint
	{
		public int endpointId { get; set; }
		public int companyId { get; set; }
		public string endpointName { get; set; }
		public string endpointUrl { get; set; }
		public string endpointUrlV2 { get; set; }
		public bool useServiceBus { get; set; }
		public string crmpath { get; set; }
		public bool internalEp { get; set; }
		public int systemId { get; set; }
		public System system { get; set; }
	}
}
