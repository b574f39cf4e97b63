/*
 * Routes time-report vehicle imported voucher sync models to the voucher service. AppliesTo claims
 * a model only by its object type. Each Execute call builds a config view, a client for the
 * configured base URL and API key, and a helper that performs the export. Only the HTTP client
 * factory is kept between calls.
 */
namespace ZalsaLio.ExternalSync.VehicleImportedVoucher.CreateVoucherRevenue;

using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using Melroro.ApiClient.Client;
using System;
using System.Net.Http;
using ZalsaLio.ExternalSync.VehicleImportedVoucher.ValbeTra;

public class VoucherRevenueExportHandler : BaseExport
{
    private readonly IHttpClientFactory _httpClientFactory;
    protected override int ExternalSyncType => (int)ZalsaLio.Core.Types.Enums.ExternalSyncType.CreateVoucherRevenueImportedVoucher;

    public VoucherRevenueExportHandler(IHttpClientFactory httpClientFactory)
    {
        _httpClientFactory = httpClientFactory;
    }

    public override bool AppliesTo(IExternalSyncModelResult model) => model.ObjectType == ExternalSyncObjectType.TimeReport_VehicleImportedVoucher;

    public override IExternalSyncExportResult Execute(ExternalSyncConfig externalSyncConfig, IExternalSyncModelResult externalSync)
    {
        var config = new VoucherRevenueMelroroConfig(externalSyncConfig);
        // The base URL must be an absolute URI, or the Uri constructor throws before any request
        // is made.
        var apiClient = ValbeTraClient.Create(_httpClientFactory, new Uri(config.BaseUrl), config.ApiKey);
        var helper = new VoucherRevenueHandlerHelper(config, apiClient);
        return helper.Export(externalSync);
    }
}
