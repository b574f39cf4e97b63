/*
 * Wraps one semicolon-split row of a supplier fraud list and exposes its nine fields by fixed
 * position, so the column order in the source decides which value each property returns.
 */
using System;
using ZalsaLio.Core.Types.Extensions.String.Truncate;
using ZalsaLio.Core.Types.__SupplierFraud;

namespace ZalsaLio.ExternalSync.SupplierFraud.Adapters
{
    public class SvenskHandelVarningslistanCsvAdapter : IImportSupplierFraudAdapter
    {
        private const int COLUMNS_IN_SOURCE_TABLE = 9;
        private readonly string[] _values;

        public string CompanyName => _values[0];
        public string ActualCompanyName => _values[1];
        public string CompanyRegistrationNumber => _values[2];
        /// <summary>
        /// Only this field goes through Truncate(100); every other property returns the raw cell
        /// text.
        /// </summary>
        public string BankgiroNumber => _values[3].Truncate(100);
        public string PostgiroNumber => _values[4];
        public string StreetAddress => _values[5];
        public string PostalAddress => _values[6];
        public string PhoneNumber => _values[7];
        public string FaxNumber => _values[8];

        public SvenskHandelVarningslistanCsvAdapter(string[] values)
        {
            // A row with more or fewer than nine cells throws here, which aborts the parse of the
            // whole file.
            if (values.Length != COLUMNS_IN_SOURCE_TABLE)
                throw new ArgumentException($"SupplierFraudSync: The imported row of data does not equal the columns of the model. Expected: {COLUMNS_IN_SOURCE_TABLE}. Was: {values.Length}.");

            _values = values;
        }
    }
}
