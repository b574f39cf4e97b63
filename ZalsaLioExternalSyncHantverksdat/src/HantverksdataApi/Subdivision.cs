/*
 * Company subdivision record with its id, name and external company number.
 */
namespace ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi
{
    public class Subdivision
    {
        public int companySubdivisionId { get; set; }
        public string companySubdivisionName { get; set; }
        public int externalCompanyNumber { get; set; }
    }
}
