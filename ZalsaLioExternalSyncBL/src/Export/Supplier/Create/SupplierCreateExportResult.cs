/*
 * Export result that holds the posted supplier request. DebugData serializes the request to JSON
 * on each read. ReadBackId, GuidId and UpdateId are never assigned, so they stay null.
 */
using BlInfoApiWrapper.Dto;
using Newtonsoft.Json;
using ZalsaLio.Core.Services.ExternalSync;
using System;

namespace ZalsaLio.ExternalSync.BL.Export.Supplier.Create
{
    public class SupplierCreateExportResult : IExternalSyncExportResult
    {
		private readonly PostSupplierRequestItem _supplier;

		public string DebugData => JsonConvert.SerializeObject(_supplier);
		public int? ReadBackId { get; }
		public Guid? GuidId { get; }
		public string UpdateId { get; }

		public SupplierCreateExportResult(PostSupplierRequestItem supplier)
		{
			_supplier = supplier;
		}
	}
}
