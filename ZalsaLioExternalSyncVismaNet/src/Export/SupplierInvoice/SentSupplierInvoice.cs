/*
 * Holds the outcome of one supplier invoice export: an action name, the data sent, the Visma.net
 * number and notes. It renders them as DebugData text and returns no ids.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using ZalsaLio.Core.Services.ExternalSync;

namespace ZalsaLio.ExternalSync.VismaNet.Export.SupplierInvoice
{
    public class SentSupplierInvoice : IExternalSyncExportResult
    {
        private readonly string _action;
        private readonly object? _sent;
        private readonly string? _supplierInvoiceNumber;
        private readonly IReadOnlyList<string> _notes;

        public const string SKIPPED = "Skipped";

        public SentSupplierInvoice(string action, object? sent, string? supplierInvoiceNumber, IEnumerable<string?> notes)
        {
            _action = action;
            _sent = sent;
            _supplierInvoiceNumber = supplierInvoiceNumber;
            // Null and empty notes are dropped, so callers can pass optional notes straight in; a
            // null sequence gives an empty list.
            _notes = (notes ?? Enumerable.Empty<string?>()).Where(x => !string.IsNullOrEmpty(x)).ToList()!;
        }

        /// <summary>
        /// Builds a result whose action is SKIPPED, the value Execute checks before clearing the
        /// export error.
        /// </summary>
        public static SentSupplierInvoice Skipped(string reason, string? supplierInvoiceNumber = null)
        {
            return new SentSupplierInvoice(SKIPPED, null, supplierInvoiceNumber, new[] { reason });
        }

        public string Action => _action;

        public IReadOnlyList<string> Notes => _notes;

        /// <summary>
        /// Lists the action, then the sent data as indented JSON only when there is any, then the
        /// number (empty text when null) and each note, one per line.
        /// </summary>
        public string DebugData
        {
            get
            {
                var lines = new List<string> { "ACTION: " + _action };

                if (_sent != null)
                {
                    lines.Add("");
                    lines.Add("SENT:");
                    lines.Add(JsonConvert.SerializeObject(_sent, Formatting.Indented));
                }

                lines.Add("");
                lines.Add("RECEIVED:");
                lines.Add("Supplier invoice number: " + _supplierInvoiceNumber);
                lines.AddRange(_notes);

                return string.Join(Environment.NewLine, lines);
            }
        }

        public int? ReadBackId => null;

        public Guid? GuidId => null;

        public string? UpdateId => null;
    }
}
