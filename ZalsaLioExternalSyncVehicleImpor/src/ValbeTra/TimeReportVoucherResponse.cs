/*
 * Presents the voucher service response as an export result. DebugData shows a fixed message when
 * no voucher tasks came back, and otherwise the whole response as indented JSON. ReadBackId,
 * GuidId and UpdateId are never assigned, so they stay null.
 */
namespace ZalsaLio.ExternalSync.VehicleImportedVoucher.ValbeTra;

using ZalsaLio.Core.Services.ExternalSync;
using Melroro.ApiClient.Responses;
using System;
using Newtonsoft.Json;

public class TimeReportVoucherResponse : IExternalSyncExportResult
{
    private readonly VehicleVoucherResponse _response;

    public TimeReportVoucherResponse(VehicleVoucherResponse response)
    {
        _response = response;
    }

    public string DebugData => _response.VoucherTask.Count == 0 ? "No vouchers was imported" : "RECEIVED:" + Environment.NewLine + JsonConvert.SerializeObject(_response, Formatting.Indented);
    public int? ReadBackId { get; } 
    public Guid? GuidId { get; }
    public string UpdateId { get; }
}
