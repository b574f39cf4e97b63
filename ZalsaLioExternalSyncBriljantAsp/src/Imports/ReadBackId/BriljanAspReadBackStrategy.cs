/*
 * Picks the read-back provider for an object type by asking each injected factory whether it
 * applies. SingleOrDefault returns null when no factory matches, which lets the caller skip that
 * read-back, and throws InvalidOperationException when more than one factory claims the same type.
 */
using System.Linq;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId.Interfaces;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId
{
    public class BriljanAspReadBackStrategy : IBriljantAspReadbackStrategy
    {
        private readonly IBriljantAspReadbackFactory[] _factories;

        public BriljanAspReadBackStrategy(IBriljantAspReadbackFactory[] factories)
        {
            _factories = factories;
        }

        public IBriljantAspReadbackProvider Create(ExternalSyncObjectType externalSyncObjectType)
        {
            return _factories.SingleOrDefault(x => x.AppliesTo(externalSyncObjectType))?.Create();
        }
    }
}
