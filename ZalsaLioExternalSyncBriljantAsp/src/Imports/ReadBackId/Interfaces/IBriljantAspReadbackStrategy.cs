/*
 * Contract that returns the readback provider for a given sync object type.
 */
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId.Interfaces;

public interface IBriljantAspReadbackStrategy
{
    IBriljantAspReadbackProvider Create(ExternalSyncObjectType externalSyncObjectType);
}
