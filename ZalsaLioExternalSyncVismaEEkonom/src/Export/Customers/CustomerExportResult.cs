/*
 * Export result for a created customer. DebugData is the customer as JSON, and UpdateId is its
 * CustomerNumber, or null when the repository returned null. ReadBackId and GuidId are never
 * assigned, so they stay null.
 */
using System;
using Newtonsoft.Json;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Customers;

public class CustomerExportResult : IExternalSyncExportResult
{
    private readonly CustomerExport _customer;

    public string DebugData => JsonConvert.SerializeObject(_customer);
    public int? ReadBackId { get; }
    public Guid? GuidId { get; }
    public string UpdateId => _customer?.CustomerNumber;

    public CustomerExportResult(CustomerExport customer)
    {
        _customer = customer;
    }
}
