/*
 * Runs one supplier fraud import in a fixed order: it reads the raw text, parses it into row
 * adapters, and hands them to the fraud service.
 */
using ZalsaLio.Core.Services.SupplierFraud;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.SupplierFraud.Interfaces;

namespace ZalsaLio.ExternalSync.SupplierFraud.Imports
{
    public class ImportSupplierFraud : BaseExternalSync
    {
        private readonly IDataReader _dataReader;
        private readonly IParser _parser;
        private readonly ISupplierFraudService _supplierFraudService;

        public ImportSupplierFraud(IDataReader dataReader, IParser parser, ISupplierFraudService supplierFraudService)
        {
            _dataReader = dataReader;
            _parser = parser;
            _supplierFraudService = supplierFraudService;
        }

        public override IExternalSyncResult Run()
        {
            var data = _dataReader.GetString();
            var importAdapters = _parser.Parse(data);

            // The shown parser builds a complete list, so a malformed row has already thrown
            // before the service is called.
            _supplierFraudService.ImportSupplierFraud(importAdapters);

            // Reports changes with no detail, whatever number of rows was imported.
            return CompletedWithChanges(null);
        }
    }
}
