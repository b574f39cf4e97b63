/*
 * Creates central invoice repositories for a base URL given at call time, all sharing the injected
 * system options.
 */
using ZalsaLio.Core.SharedKernel.Configuration;

namespace ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi
{
    public class CentralESupplierInvoiceRepositoryFactory : ICentralESupplierInvoiceRepositoryFactory
    {
        private readonly ISystemOptions _systemOptions;
        public CentralESupplierInvoiceRepositoryFactory(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }
        public ICentralESupplierInvoiceRepository Create(string baseUrl)
        {
            return new CentralESupplierInvoiceRepository(baseUrl, _systemOptions);
        }
    }
}
