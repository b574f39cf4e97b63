/*
 * Splits semicolon-separated text into lines and cells, wraps each line in an adapter, and drops
 * the first line as a header.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using ZalsaLio.ExternalSync.SupplierFraud.Adapters;
using ZalsaLio.ExternalSync.SupplierFraud.Interfaces;
using ZalsaLio.Core.Types.__SupplierFraud;

namespace ZalsaLio.ExternalSync.SupplierFraud.Parsers
{
    public class SvenskHandelVarningslistanCsvParser : IParser
    {
        public IEnumerable<IImportSupplierFraudAdapter> Parse(string data)
        {
            // Trimming stops a final newline from becoming an empty one-cell row that would throw.
            // For example, "h\r\nrow\r\n" would otherwise split into "h", "row" and "".
            return Regex.Split(data.TrimEnd('\r', '\n'), System.Environment.NewLine)
                .Select(x => new SvenskHandelVarningslistanCsvAdapter(x.Split(';')))
                .Skip(1)
                .ToList();
        }
    }
}
