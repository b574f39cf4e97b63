/*
 * Turns raw import text into a sequence of supplier fraud row adapters.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Types.__SupplierFraud;

namespace ZalsaLio.ExternalSync.SupplierFraud.Interfaces
{
    public interface IParser
    {
        IEnumerable<IImportSupplierFraudAdapter> Parse(string data);
    }
}
