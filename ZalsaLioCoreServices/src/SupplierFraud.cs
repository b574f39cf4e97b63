/*
 * Declares one method that imports a sequence of supplier fraud adapters.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Types.__SupplierFraud;

namespace ZalsaLio.Core.Services.SupplierFraud;

public interface ISupplierFraudService
{
    void ImportSupplierFraud(IEnumerable<IImportSupplierFraudAdapter> data);
}
