/*
 * Declares what a status export reads from a work order (its identity, TelvaVio status code and
 * flags) and the URL, token and company settings an order export is configured with.
 */
using System;
using Newtonsoft.Json;
using ZalsaLio.Core.SharedKernel;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.TelvaVio.Imports;

namespace ZalsaLio.ExternalSync.TelvaVio.Exports.Order
{
	public interface ITelvaVioWorkOrderDto
	{
		string WorkorderId { get; }
		int ExternalReference { get; }
		string ExternalSystem { get; }
		int? Status { get; }
		DateTime? Modified { get; }
		bool UEStatus { get; }
		int? Company { get; }
        bool ShouldUpdateStatus();
        bool ShouldUpdateRearrangementStatus();
        bool ShouldUpdatePickUpFurnitureStatus();
	}

	public interface IExportOrderConfig : IExternalSyncConfig
	{
		string Url { get; }

		string Token { get; }
        int Company { get; }
	}
}
