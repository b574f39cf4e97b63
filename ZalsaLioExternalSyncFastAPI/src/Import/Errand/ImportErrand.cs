/*
 * Imports FastAPI errands fetched since FetchFrom into ValbeTra as work orders, sending one import
 * command per errand together with the property found for it. Run blocks on every asynchronous
 * call, so errands are handled one at a time in fetch order. The first exception ends the run, and
 * errands before it stay imported.
 */
using System.Linq;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.FastAPI.Api;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Core;
using ZalsaLio.Core.Types.Extensions;
using ZalsaLio.ExternalSync.FastAPI.Api.Extensions;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Entities.Workorder;

namespace ZalsaLio.ExternalSync.FastAPI.Import.Errand
{
    public class ImportErrand : BaseExternalSync
    {
        private readonly IFastApiClient _fastApiClient;
        private readonly IValbeTraClient _valbeTraClient;
        private readonly ImportErrandConfig _importErrandConfig;
        
        public ImportErrand(IFastApiClient fastApiClient, IValbeTraClient valbeTraClient, ImportErrandConfig importErrandConfig)
        {
            _fastApiClient = fastApiClient;
            _valbeTraClient = valbeTraClient;
            _importErrandConfig = importErrandConfig;
        }

        #pragma warning disable 618
        public override IExternalSyncResult Run()
        {
            var errands = _fastApiClient
                .GetErrandsAsync(_importErrandConfig.FetchFrom)
                .GetAwaiter()
                .GetResult()
                .ToList();
            
            // An empty fetch returns before a property finder is built, so no further FastAPI
            // calls are made.
            if (errands.None())
            {
                return NoChanges();
            }
            
            // One finder is created per run and handed to the property lookup of every errand.
            var propertyFinder = PropertyFinder.Create(_fastApiClient);
            
            foreach (var errand in errands)
            {
                var property = errand.FindPropertyAsync(propertyFinder).GetAwaiter().GetResult();
                
                // Existing work orders are not updated from here, and the import outcome is not
                // read.
                _valbeTraClient.Workorder.Commands.ImportAsync(new ImportWorkorderCommand
                {
                    Data = new ImportErrandData(errand, property),
                    CompanyId = _importErrandConfig.CompanyId,
                    DefaultProject = _importErrandConfig.DefaultProject,
                    ExternalSystem = _importErrandConfig.SystemName,
                    UpdateIfExists = false,
                    ExistingProjectRequired = true
                }).GetAwaiter().GetResult();
            }
            
            // Reached whenever at least one errand was fetched, whatever each import returned.
            return CompletedWithChanges();
        }
    }
}
