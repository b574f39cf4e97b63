/*
 * Imports a read-only batch of external customers for one company asynchronously, with a flag for
 * missing customers, and returns the counts.
 */
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace ZalsaLio.Core.Infrastructure.CustomerImport
{
    public interface ICustomerImporter
    {
        Task<CustomerImportResult> Import(int companyId, IReadOnlyCollection<ExternalCustomer> customers, bool deactivateMissing, CancellationToken cancellationToken);
    }
}
