/*
 * Marks local work orders as invoiced once Hantverksdata stops listing them. Run fetches the
 * company's external references for the hantverksdata system and keeps those in Created or
 * HasBeenCompleted status. It then downloads the full external order list and treats each kept
 * reference whose ExternalReference matches no OrderNumber as invoiced.
 * UpdateStatusToInvoicedModel and HanverksdataExternalReferencesModel adapt the reference and the
 * config to the service's model interfaces.
 */
using System;
using System.Linq;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi;

namespace ZalsaLio.ExternalSync.Hantverksdata.Imports.InvoicedWorkorders
{
    public class InvoicedWorkordersSync : BaseExternalSync
    {
        private readonly IHantverksdataApi _hantverksdataApi;
        private readonly IWorkorderService _workorderService;

        private readonly InvoicedWorkordersSyncConfig _config;
        public InvoicedWorkordersSync(IHantverksdataApi hantverksdataApi, IWorkorderService workorderService, InvoicedWorkordersSyncConfig config)
        {
            _hantverksdataApi = hantverksdataApi;
            _workorderService = workorderService;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            var externalReferences = _workorderService.GetExternalReferences(new HanverksdataExternalReferencesModel(_config))
                .Where(x => x.Status == WorkorderStatus.HasBeenCompleted || x.Status == WorkorderStatus.Created);

            // MinValue formats as the earliest sortable timestamp, so the request asks for every
            // order rather than a recent window.
            var externalWorkorders = _hantverksdataApi.GetWorkOrders(DateTime.MinValue);

            // Example: kept references A, B and C with external orders B and D select A and C. An
            // empty external list selects every kept reference. ToList fixes the result so the
            // comparison runs only once.
            var invoicedWorkorders = externalReferences.Where(x => externalWorkorders.All(e => e.OrderNumber != x.ExternalReference))
                                                        .ToList();

            if (!invoicedWorkorders.Any())
            {
                return NoChanges();
            }


            foreach (var invoicedWorkorder in invoicedWorkorders)
            {
                _workorderService.UpdateStatus(new UpdateStatusToInvoicedModel(invoicedWorkorder));
            }

            return CompletedWithChanges();
        }
    }

    public class UpdateStatusToInvoicedModel : IUpdateStatusModel
    {
        private readonly IExternalReferenceModelResult _invoicedWorkorder;

        public UpdateStatusToInvoicedModel(IExternalReferenceModelResult invoicedWorkorder)
        {
            _invoicedWorkorder = invoicedWorkorder;
        }

        public int Id { get => _invoicedWorkorder.WorkorderId; }
        public WorkorderStatus Status => WorkorderStatus.Invoiced;
    }

    /// <summary>
    /// Same value as Configuration.SYNC_SYSTEM_NAME, written inline.
    /// </summary>
    public class HanverksdataExternalReferencesModel : IExternalReferencesModel
    {
        private readonly InvoicedWorkordersSyncConfig _config;

        public HanverksdataExternalReferencesModel(InvoicedWorkordersSyncConfig config)
        {
            _config = config;
        }

        public int CompanyId => _config.Company;
        public string ExternalSystem => "hantverksdata";
    }
}
