/*
 * Readback for suppliers. The factory is selected for the Supplier object type, and its provider
 * does no work and always reports success, so supplier readbacks complete without contacting
 * Briljant.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId.Interfaces;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId.Providers;

public class ReadBackSupplierFactory : IBriljantAspReadbackFactory
{
    public bool AppliesTo(ExternalSyncObjectType externalSyncObjectType)
    {
        return externalSyncObjectType == ExternalSyncObjectType.Supplier;
    }

    public IBriljantAspReadbackProvider Create()
    {
        return new ReadBackSupplier();
    }
}

public class ReadBackSupplier : IBriljantAspReadbackProvider
{
    public bool Run(ExternalSyncReadBack readBack, BriljantAspReadBackIdConfig config)
    {
        return true;
    }
}
