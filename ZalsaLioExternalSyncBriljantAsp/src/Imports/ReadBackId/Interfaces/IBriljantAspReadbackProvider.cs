/*
 * Contract for one readback run on a record, returning a success flag.
 */
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId.Interfaces;

public interface IBriljantAspReadbackProvider
{
    bool Run(ExternalSyncReadBack readBack, BriljantAspReadBackIdConfig config);
}
