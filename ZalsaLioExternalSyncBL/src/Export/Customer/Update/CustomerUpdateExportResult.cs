/*
 * Wraps the request sent for a customer update. DebugData serialises that request to JSON, while
 * ReadBackId, GuidId and UpdateId always return null.
 */
using BlInfoApiWrapper.Dto;
using Newtonsoft.Json;
using ZalsaLio.Core.Services.ExternalSync;
using System;

namespace ZalsaLio.ExternalSync.BL.Export.Customer.Update;

public class CustomerUpdateExportResult : IExternalSyncExportResult
{
    private readonly PutCustomerRequestItem _customer;

    public string DebugData => JsonConvert.SerializeObject(_customer);
    public int? ReadBackId => null;
    public Guid? GuidId { get; }
    public CustomerUpdateExportResult(PutCustomerRequestItem customer)
    {
        _customer = customer;
    }

    public string UpdateId { get; }
}
