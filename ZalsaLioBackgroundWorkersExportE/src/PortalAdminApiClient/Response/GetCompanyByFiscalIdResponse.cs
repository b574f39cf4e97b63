/*
 * Reply of GetCompanyByVatNumber, which deserializes only the matching companyId.
 */
namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.PortalAdminApiClient.Response;

public class GetCompanyByFiscalIdResponse
{
    public int companyId { get; set; }
}
