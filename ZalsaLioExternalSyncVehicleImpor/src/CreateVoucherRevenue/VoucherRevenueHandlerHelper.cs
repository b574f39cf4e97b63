/*
 * Turns one sync model into a create-voucher command and sends it to the voucher service. The time
 * report id comes from the model's XML, and the voucher type comes from two config flags. The
 * service's response is wrapped as the export result.
 */
namespace ZalsaLio.ExternalSync.VehicleImportedVoucher.CreateVoucherRevenue;

using ZalsaLio.Core.Services.ExternalSync;
using Melroro.ApiClient.Client;
using System;
using Melroro.ApiClient.Api.Entities.TimeReport;
using ZalsaLio.ExternalSync.VehicleImportedVoucher.ValbeTra;

public class VoucherRevenueHandlerHelper
{
    private readonly VoucherRevenueMelroroConfig _config;
    private readonly IValbeTraClient _valbeTraClient;

    public VoucherRevenueHandlerHelper(VoucherRevenueMelroroConfig config, IValbeTraClient valbeTraClient)
    {
        _config = config;
        _valbeTraClient = valbeTraClient;
    }

    public IExternalSyncExportResult Export(IExternalSyncModelResult model)
    {
        // A missing id element becomes an empty string, which fails the parse below, so the
        // exception message then ends with no id.
        string id = model.Data.Root.Element("id")?.Value ?? string.Empty;
        if(!int.TryParse(id, out var timereportId))
        {
            throw new Exception("Not able to trigger create voucher for timereport " + id);
        }

        // The flags combine into a type: vehicle "1" with salesman "1" gives 3, vehicle only gives
        // 1, salesman only gives 2, and neither gives 0. The match is exact, so "true" or " 1"
        // counts as off, and a null flag throws on Equals.
        int type = 0;
        if (_config.CreateVehicleVoucher.Equals("1") && _config.CreateSalesmanVoucher.Equals("1"))
        {
            type = 3;
        }
        else if (_config.CreateVehicleVoucher.Equals("1"))
        {
            type = 1;
        }
        else if (_config.CreateSalesmanVoucher.Equals("1"))
        {
            type = 2;
        }

        var command = new CreateImportedVoucherCommand
        {
            CompanyId = _config.Company!.Value,
            ExternalSyncId = model.Id,
            TimeReportId = timereportId,
            VoucherType = type
        };

        // Blocks the calling thread until the asynchronous call completes.
        var result = _valbeTraClient.TimeReport.CreateVehicleVoucher(command).GetAwaiter().GetResult().ThrowIfFailed();
        
        return new TimeReportVoucherResponse(result.Result);
    }
}
