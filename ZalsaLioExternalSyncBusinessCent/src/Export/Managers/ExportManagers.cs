/*
 * Pushes a company's salespeople to the remote salespersonPurchasersImport endpoint one at a time.
 * Each one is looked up by id, then created by POST or, when the lookup returned a Guid, updated
 * by PATCH. A single endpoint object is reused throughout, with its filter and entity Guid
 * rewritten for each salesperson.
 */
using System;
using System.Linq;
using ZalsaLio.Core.Infrastructure.Salesman;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.Odata.Filters;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export;

namespace ZalsaLio.ExternalSync.BusinessCentral.Export.Managers;

public class ExportManagers : BaseExternalSync
{
    private readonly ExportManagersConfig _config;
    private readonly IBusinessCentralApiClient _client;
    private readonly ISalesmanRepository _service;

    public ExportManagers(
        ExportManagersConfig config,
        IBusinessCentralApiClient client,
        ISalesmanRepository service
    )
    {
        _config = config;
        _client = client;
        _service = service;
    }

    public override IExternalSyncResult Run()
    {
        var managers = _service.GetManagers(_config.CompanyId);
        var endpoint = new Endpoint(_config.Url, "salespersonPurchasersImport");
        // True once any salesperson has been sent, and false for an empty list.
        var count = false;

        foreach (var manager in managers)
        {
            // For a salesperson with Id 42, this matches str_code equal to "42".
            endpoint.OdataFilter = new ODataFilter<ManagerResponse>(
                Equals<ManagerResponse>.Value(a => a.str_code, manager.Id.ToString())
            ).Build();

            // An empty result and a match without a Guid both give null and lead to a POST.
            // GetResult rethrows a failed call's own exception, which ends the run.
            var guid = _client.Get<ManagerResponse>(endpoint).GetAwaiter().GetResult().FirstOrDefault()?.Guid;
            var request = MapToRequest(manager);

           if (!guid.HasValue)
           {
               _client.Post<ManagerRequest, ManagerResponse>(endpoint, request).GetAwaiter().GetResult();
           }
                
            if (guid.HasValue)
            {
                endpoint.EntityGuid = guid;
                _client.Patch<ManagerRequest, ManagerResponse>(endpoint, request).GetAwaiter().GetResult();
            }

            // Cleared so that the next salesperson's lookup and write do not carry this Guid.
            endpoint.EntityGuid = null;
            count = true;
        }

        return Completed(count, null);
    }
    
    private static ManagerRequest MapToRequest(ZalsaLio.Core.Types.Models.SalesmanModel manager)
    {
        return new ManagerRequest
        {
            Id = manager.Id.ToString(),
            Name = manager.Name,
            Email = manager.Email,
            Phone = manager.Phone
        };
    }

}
