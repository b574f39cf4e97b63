/*
 * Registers the pre-invoice read-back with the strategy. It claims only the PreInvoice object
 * type, and each Create call returns a new ReadBackInvoice that shares this factory's repository
 * factory and pre-invoice service. Because the strategy uses SingleOrDefault, no other factory may
 * also claim PreInvoice.
 */
using ZalsaLio.Core.Services.PreInvoice;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId.Interfaces;
using ZalsaLio.ExternalSync.BriljantAsp.Interfaces;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId.Providers
{
    public class ReadBackInvoiceFactory : IBriljantAspReadbackFactory
    {
        private readonly IBriljantAspRepositoryFactory _briljantAspRepositoryFactory;
        private readonly IPreInvoiceService _preInvoiceService;

        public ReadBackInvoiceFactory(IBriljantAspRepositoryFactory briljantAspRepositoryFactory, IPreInvoiceService preInvoiceService)
        {
            _briljantAspRepositoryFactory = briljantAspRepositoryFactory;
            _preInvoiceService = preInvoiceService;
        }
        public bool AppliesTo(ExternalSyncObjectType externalSyncObjectType)
        {
            return externalSyncObjectType == ExternalSyncObjectType.PreInvoice;
        }

        public IBriljantAspReadbackProvider Create()
        {
            return new ReadBackInvoice(_briljantAspRepositoryFactory, _preInvoiceService);
        }
    }
}
