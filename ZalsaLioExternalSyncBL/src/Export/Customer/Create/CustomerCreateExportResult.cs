/*
 * Carries the response of a customer create. DebugData serialises it to JSON, UpdateId gives its
 * Id or null for a null response, and ReadBackId and GuidId are never set.
 */
using BlInfoApiWrapper.Dto;
using Newtonsoft.Json;
using ZalsaLio.Core.Services.ExternalSync;
using System;

namespace ZalsaLio.ExternalSync.BL.Export.Customer.Create;

public class CustomerCreateExportResult : IExternalSyncExportResult
{
    private readonly PostCustomerResponseItem _customer;

    public string DebugData => JsonConvert.SerializeObject(_customer);
    public int? ReadBackId { get; }
    public Guid? GuidId { get; }
    public CustomerCreateExportResult(PostCustomerResponseItem customer)
    {
        _customer = customer;
    }

    public string UpdateId => _customer?.Id;
}
