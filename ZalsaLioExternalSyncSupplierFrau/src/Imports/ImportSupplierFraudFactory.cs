/*
 * Lets the sync framework choose this import by resource type, and builds a new
 * ImportSupplierFraud on each request, giving each one the same reader, parser and service
 * instances held here.
 */
using ZalsaLio.Core.Services.SupplierFraud;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.ExternalSync.SupplierFraud.Interfaces;

namespace ZalsaLio.ExternalSync.SupplierFraud.Imports
{
    public class ImportSupplierFraudFactory : IExternalSyncFactory
    {
        private readonly IDataReader _dataReader;
        private readonly IParser _parser;
        private readonly ISupplierFraudService _supplierFraudService;

        public ImportSupplierFraudFactory(IDataReader dataReader, IParser parser, ISupplierFraudService supplierFraudService)
        {
            _dataReader = dataReader;
            _parser = parser;
            _supplierFraudService = supplierFraudService;
        }

        /// <summary>
        /// Matches only configs whose numeric ResourceType equals the SupplierFraud enum value.
        /// </summary>
        public bool AppliesTo(ExternalSyncConfig externalSyncConfig) => externalSyncConfig.ResourceType == (int) ResourceType.SupplierFraud;
        /// <summary>
        /// The passed config is ignored, so every sync built here behaves the same.
        /// </summary>
        public IExternalSync Create(ExternalSyncConfig syncConfig) => new ImportSupplierFraud(_dataReader, _parser, _supplierFraudService);
    }
}
