/*
 * Immutable pair of a company id and a profit centre number, set in the constructor and exposed
 * through IProfitCentreGuidIdModel.
 */
using ZalsaLio.Core.Services.ImportedProfitCentre;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.SupplierInvoices
{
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
}
