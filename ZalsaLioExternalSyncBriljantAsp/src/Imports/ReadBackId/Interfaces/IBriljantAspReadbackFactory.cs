/*
 * Contract for picking a readback provider by sync object type: AppliesTo tests the type and
 * Create builds the provider.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId.Interfaces;

public interface IBriljantAspReadbackFactory
{
    bool AppliesTo(ExternalSyncObjectType externalSyncObjectType);
    IBriljantAspReadbackProvider Create();
}
