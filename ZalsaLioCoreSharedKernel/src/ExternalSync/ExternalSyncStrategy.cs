/*
 * Picks an external sync implementation by asking the injected factories, in array order, whether
 * they apply to the config. The first one that applies creates the instance. When none applies,
 * the method returns null.
 */
using System.Linq;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    public class ExternalSyncStrategy : IExternalSyncStrategy
    {
        private readonly IExternalSyncFactory[] _factories;
        
        public ExternalSyncStrategy(IExternalSyncFactory[] factories)
        {
            _factories = factories;
        }
        
        public IExternalSync Create(ExternalSyncConfig externalSyncConfig)
        {
            return _factories.FirstOrDefault(x => x.AppliesTo(externalSyncConfig))?.Create(externalSyncConfig);
        }
    }
}
