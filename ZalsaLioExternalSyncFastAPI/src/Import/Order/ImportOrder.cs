/*
 * Imports FastAPI orders fetched since FetchFrom as ValbeTra work orders. Run hands each order,
 * with one property finder shared for the run, to ProcessOrder. ProcessOrder applies the
 * contractor filter, loads the case, the space and the spatial system reached through the space,
 * imports them, and can write the new work order id back. Every async call is blocked on, so
 * orders run one at a time, and an exception stops the run after earlier orders were imported.
 */
using System.Linq;
using System.Threading.Tasks;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.FastAPI.Api;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Core;
using ZalsaLio.ExternalSync.FastAPI.Api.Extensions;
using ZalsaLio.Core.Types.Extensions;
using ZalsaLio.ExternalSync.FastAPI.ValbeTra.Entities.Workorder;

namespace ZalsaLio.ExternalSync.FastAPI.Import.Order
{
    /// <summary>
    /// Same flow as the Syrerio import without the error report; only created work orders count as
    /// changes.
    /// </summary>
    public class ImportOrder : BaseExternalSync
    {
        private readonly IFastApiClient _fastApiClient;
        private readonly IValbeTraClient _valbeTraClient;
        private readonly ImportOrderConfig _importOrderConfig;
        
        public ImportOrder(IFastApiClient fastApiClient, IValbeTraClient valbeTraClient, ImportOrderConfig importOrderConfig)
        {
            _fastApiClient = fastApiClient;
            _valbeTraClient = valbeTraClient;
            _importOrderConfig = importOrderConfig;
        }
        
        #pragma warning disable 618
        public override IExternalSyncResult Run()
        {
            var orders = _fastApiClient
                .GetOrdersAsync(_importOrderConfig.FetchFrom)
                .GetAwaiter()
                .GetResult()
                .ToList();
            
            if (orders.None())
            {
                return NoChanges();
            }
            
            var propertyFinder = PropertyFinder.Create(_fastApiClient);
            var hasChanges = false;

            foreach(var order in orders)
            {
                // ProcessOrder stays left of || so it runs for every order; swapped,
                // short-circuiting would skip every order after the first change.
                hasChanges = ProcessOrder(order, propertyFinder).GetAwaiter().GetResult() || hasChanges;
            }
            
            return Completed(hasChanges);
        }
        
        private async Task<bool> ProcessOrder(Api.Schema.Fi2Order.Fi2Order order, PropertyFinder propertyFinder)
        {
            if (!string.IsNullOrEmpty(_importOrderConfig.OrderContractorActorFullNameFilter))
            {
                var orderCompanyActorFullName = order.Fi2OrderContractor?.Fi2ActorPartner?.Fi2PartFullname ?? string.Empty;

                // Skips only an order whose contractor name is known and differs, compared
                // ordinally and case-sensitively: filter "A" skips contractor "B" but imports "A"
                // or a missing name.
                if (!string.IsNullOrEmpty(orderCompanyActorFullName) && orderCompanyActorFullName != _importOrderConfig.OrderContractorActorFullNameFilter)
                {
                    return false;
                }
            }
            
            // Uses the first parent tagged "fi2case"; when there is none, caseId is null and no
            // case is requested.
            var caseId = order.Fi2OrderParentobject
                .FirstOrDefault(x => x.Fi2Item == "fi2case")?.Fi2ParentIds.Fi2Id;

            var fi2Case = string.IsNullOrEmpty(caseId) ? null : await _fastApiClient.GetFi2CaseAsync(caseId);

            var spaceId = order.Fi2OrderParentobject
                .FirstOrDefault(x => x.Fi2Item == "fi2space")?.Fi2ParentIds.Fi2Id;

            var fi2Space = string.IsNullOrEmpty(spaceId) ? null : await _fastApiClient.GetFi2SpaceAsync(spaceId);
            
            // Takes the spatial system only from the space's own parent when that parent is tagged
            // "fi2spatisystem".
            var spatiSystemId = fi2Space?.Fi2SpaceParentobject?.Fi2Item == "fi2spatisystem" ? fi2Space.Fi2SpaceParentobject.Fi2ParentIds?.Fi2Id : null;

            var fi2SpatiSystem = string.IsNullOrEmpty(spatiSystemId) ? null : await _fastApiClient.GetFi2SpatiSystemAsync(spatiSystemId);

            var property = await order.FindPropertyAsync(propertyFinder);
            
            var importResult = await _valbeTraClient.Workorder.Commands.ImportAsync(new ImportWorkorderCommand
            {
                Data = new ImportOrderData(order, property, fi2Case, fi2Space, fi2SpatiSystem),
                CompanyId = _importOrderConfig.CompanyId,
                DefaultProject = _importOrderConfig.DefaultProject,
                ExternalSystem = _importOrderConfig.SystemName,
                UpdateIfExists = _importOrderConfig.UpdateIfExists,
                ExistingProjectRequired = true
            });

            // Any result other than Created returns false, so even under UpdateIfExists an
            // existing work order neither counts nor gets a write-back.
            if (importResult.ImportResult != ImportResult.Created)
            {
                return false;
            }

            if (_importOrderConfig.WriteBackWorkorderId)
            {
                // Puts the new work order id into the order's comment. If the following save
                // throws, the work order already exists in ValbeTra.
                order.SetComment(importResult.Data.Id.ToString());
                await _fastApiClient.Update(order);
            }
            
            return true;
        }
    }
}
