/*
 * Declares a bulk import taking a sequence of IImportSupplierFraudAdapter items, with no return
 * value.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Types.__SupplierFraud;

namespace ZalsaLio.Core.Infrastructure.SupplierFraud;

public interface ISupplierFraudRepository
{
    void ImportSupplierFraud(IEnumerable<IImportSupplierFraudAdapter> data);
}
