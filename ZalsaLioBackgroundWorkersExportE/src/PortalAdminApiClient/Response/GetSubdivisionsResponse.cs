/*
 * Reply shape for GetSubdivisionsByUser and GetSubdivision. data lists subdivisions with their
 * external company number, user count and companyId. PropertyResponse uses the same propertyId and
 * propertyValue names that PropertyRequest sends.
 */
namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient.Response
{
    public class GetSubdivisionsResponse
    {
        public SubdivisionResponse[] data { get; set; }
    }

    public class PropertyResponse
    {
        public int propertyId { get; set; }
        public string propertyValue { get; set; }
    }

    public class SubdivisionResponse
    {
        public int subdivisionId { get; set; }
        public string subdivisionName { get; set; }
        public int externalCompanyNumber { get; set; }
        public int userCount  { get; set; }
        public int companyId { get; set; }
    }
}
