/*
 * Holds the settings that one read-back run uses; CompanyId and SyncId stay null unless the
 * builder sets them.
 */
namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId
{
    public class BriljantAspReadBackIdConfig
    {
        public string SoapEndpoint { get; set; }
        public string SoapUsername { get; set; }
        public string SoapPassword { get; set; }
        public int ClientId { get; set; }
        public int? CompanyId { get; set; }
        public int? SyncId { get; set; }
    }
}
