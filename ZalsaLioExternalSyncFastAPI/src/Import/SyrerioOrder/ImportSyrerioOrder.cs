/*
 * Imports FastAPI orders as ValbeTra work orders and adds an error report from the Syrerio DB
 * access service for orders whose case is found. Run hands each order, with one property finder
 * shared for the run, to ProcessOrder. ProcessOrder filters by contractor, loads the case, the
 * space and the space's spatial system, fetches the report, imports the bundle and can write the
 * id back. Async calls are blocked on, so orders are processed in fetch order, and an exception
 * ends the run after earlier imports.
 */
using System.Linq;
using System.Threading.Tasks;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.FastAPI.Api;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Core;
using ZalsaLio.ExternalSync.FastAPI.SyrerioDbAccess;
using ZalsaLio.ExternalSync.FastAPI.Api.Extensions;
using ZalsaLio.Core.Types.Extensions;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Entities.Workorder;

namespace ZalsaLio.ExternalSync.FastAPI.Import.SyrerioOrder
{
    public class ImportSyrerioOrder : BaseExternalSync
    {
        private readonly IFastApiClient _fastApiClient;
        private readonly IValbeTraClient _valbeTraClient;
        private readonly ISyrerioDbAccessApiClient _syrerioDbAccessApiClient;
        private readonly ImportSyrerioOrderConfig _importSyrerioOrderConfig;
        
        public ImportSyrerioOrder(IFastApiClient fastApiClient, IValbeTraClient valbeTraClient, ISyrerioDbAccessApiClient syrerioDbAccessApiClient, ImportSyrerioOrderConfig importSyrerioOrderConfig)
        {
            _fastApiClient = fastApiClient;
            _valbeTraClient = valbeTraClient;
            _syrerioDbAccessApiClient = syrerioDbAccessApiClient;
            _importSyrerioOrderConfig = importSyrerioOrderConfig;
        }
        
        #pragma warning disable 618
        public override IExternalSyncResult Run()
        {
            var orders = _fastApiClient
                .GetOrdersAsync(_importSyrerioOrderConfig.FetchFrom)
                .GetAwaiter()
                .GetResult()
                .ToList();
            
            // An empty fetch returns before a finder is built or anything is imported.
            if (orders.None())
            {
                return NoChanges();
            }
            
            var propertyFinder = PropertyFinder.Create(_fastApiClient);
            var hasChanges = false;

            foreach(var order in orders)
            {
                // ProcessOrder stays left of || so it runs for every order; swapped,
                // short-circuiting would skip every order after the first created one.
                hasChanges = ProcessOrder(order, propertyFinder).GetAwaiter().GetResult() || hasChanges;
            }
            
            // hasChanges is true only when at least one work order was newly created.
            return Completed(hasChanges);
        }
        
        private async Task<bool> ProcessOrder(Api.Schema.Fi2Order.Fi2Order order, PropertyFinder propertyFinder)
        {
            if (!string.IsNullOrEmpty(_importSyrerioOrderConfig.OrderContractorActorFullNameFilter))
            {
                var orderCompanyActorFullName = order.Fi2OrderContractor?.Fi2ActorPartner?.Fi2PartFullname ?? string.Empty;

                // Skips only when the contractor name is known and differs, compared ordinally and
                // case-sensitively: filter "A" skips contractor "B" but imports "A" and orders
                // with no name.
                if (!string.IsNullOrEmpty(orderCompanyActorFullName) &&
                    orderCompanyActorFullName != _importSyrerioOrderConfig.OrderContractorActorFullNameFilter)
                {
                    return false;
                }
            }
            
            // The first parent tagged "fi2case" wins. When there is none, the id is null, so no
            // case is requested and no error report either.
            var caseId = order.Fi2OrderParentobject
                .FirstOrDefault(x => x.Fi2Item == "fi2case")?.Fi2ParentIds.Fi2Id;

            var fi2Case = string.IsNullOrEmpty(caseId) ? null : await _fastApiClient.GetFi2CaseAsync(caseId);

            var spaceId = order.Fi2OrderParentobject
                .FirstOrDefault(x => x.Fi2Item == "fi2space")?.Fi2ParentIds.Fi2Id;

            var fi2Space = string.IsNullOrEmpty(spaceId) ? null : await _fastApiClient.GetFi2SpaceAsync(spaceId);
            
            // The spatial system comes only from the space's own parent, and only when that parent
            // is tagged "fi2spatisystem".
            var spatiSystemId = fi2Space?.Fi2SpaceParentobject?.Fi2Item == "fi2spatisystem" ? fi2Space.Fi2SpaceParentobject.Fi2ParentIds?.Fi2Id : null;

            var fi2SpatiSystem = string.IsNullOrEmpty(spatiSystemId) ? null : await _fastApiClient.GetFi2SpatiSystemAsync(spatiSystemId);

            var property = await order.FindPropertyAsync(propertyFinder);
            
            // Keyed by the fetched case's Id, so the report is requested only when a case loaded
            // with an Id; otherwise null is passed on.
            var errorReport = string.IsNullOrEmpty(fi2Case?.Id) ? null : await _syrerioDbAccessApiClient.GetErrorReport(fi2Case.Id);

            var importResult = await _valbeTraClient.Workorder.Commands.ImportAsync(new ImportWorkorderCommand
            {
                Data = new ImportSyrerioOrderData(order, property, fi2Case, fi2Space, fi2SpatiSystem, errorReport),
                CompanyId = _importSyrerioOrderConfig.CompanyId,
                DefaultProject = _importSyrerioOrderConfig.DefaultProject,
                ExternalSystem = _importSyrerioOrderConfig.SystemName,
                UpdateIfExists = _importSyrerioOrderConfig.UpdateIfExists,
                ExistingProjectRequired = true
            });

            // Any result other than Created returns false, so a work order updated under
            // UpdateIfExists neither counts as a change nor gets a write-back.
            if (importResult.ImportResult != ImportResult.Created)
            {
                return false;
            }

            if (_importSyrerioOrderConfig.WriteBackWorkorderId)
            {
                // Stores the new work order id in the order's comment before saving the order to
                // FastAPI. If that save throws, the work order already exists in ValbeTra.
                order.SetComment(importResult.Data.Id.ToString());
                await _fastApiClient.Update(order);
            }
            
            return true;
        }
    }
}
