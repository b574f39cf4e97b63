/*
 * Holds the supplier request that was sent and the supplier number that came back, and formats
 * both as readable debug text with the request serialized as indented JSON.
 */
using System;
using Newtonsoft.Json;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Export;

namespace ZalsaLio.ExternalSync.VismaNet.Export.Supplier
{
    public class CreatedSupplier : IExternalSyncExportResult
    {
        private readonly SupplierRequest _sent;
        private readonly string _supplierNumber;

        public CreatedSupplier(SupplierRequest sent, string supplierNumber)
        {
            _sent = sent;
            _supplierNumber = supplierNumber;
        }

        public string DebugData => $"SENT:{Environment.NewLine}" +
                                   $"{JsonConvert.SerializeObject(_sent, Formatting.Indented)}{Environment.NewLine}{Environment.NewLine}" +
                                   $"RECEIVED:{Environment.NewLine}" +
                                   $"Supplier number: {_supplierNumber}";

        /// <summary>
        /// These three are getter-only and not set in the constructor, so they stay null for every
        /// instance.
        /// </summary>
        public int? ReadBackId { get; }

        public Guid? GuidId { get; }
        
        public string UpdateId { get; }
    }
}
