/*
 * Pairs a factory that claims the Customer object type with a provider whose Run ignores its
 * arguments and returns true. The read-back job therefore marks every customer read-back completed
 * without calling the service.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId.Interfaces;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId.Providers
{
    public class ReadBackCustomerFactory : IBriljantAspReadbackFactory
    {
        public bool AppliesTo(ExternalSyncObjectType externalSyncObjectType)
        {
            return externalSyncObjectType == ExternalSyncObjectType.Customer;
        }

        public IBriljantAspReadbackProvider Create()
        {
            return new ReadBackCustomer();
        }
    }

    public class ReadBackCustomer : IBriljantAspReadbackProvider
    {
        public bool Run(ExternalSyncReadBack readBack, BriljantAspReadBackIdConfig config)
        {
            return true;
        }
    }
}
