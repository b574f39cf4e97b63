/*
 * Key of company id and profit centre number, passed to the imported profit centre service to look
 * up that profit centre's GUID.
 */
using ZalsaLio.Core.Services.ImportedProfitCentre;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Invoices;

public class ProfitCentreGuidIdModel : IProfitCentreGuidIdModel
{
    public int CompanyId { get; }

    public string ProfitCentreNumber { get; }

    public ProfitCentreGuidIdModel(int companyId, string profitCentreNumber)
    {
        CompanyId = companyId;
        ProfitCentreNumber = profitCentreNumber;
    }
}
