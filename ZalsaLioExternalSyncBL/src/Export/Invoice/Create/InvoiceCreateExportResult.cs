namespace ZalsaLio.ExternalSync.BL.Export.Invoice.Create
{
    using System;
    using ZalsaLio.Core.Services.ExternalSync;

    /// <summary>
    /// Specifies the <see cref="InvoiceCreateExportResult"/>.
    /// </summary>
    public class InvoiceCreateExportResult : IExternalSyncExportResult
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="InvoiceCreateExportResult"/> class.
        /// </summary>
        /// <param name="debugData">The debug data.</param>
        /// <param name="readBackId">The read back id.</param>
        public InvoiceCreateExportResult(string debugData, int? readBackId)
        {
            // ReadBackId holds the id of the created order, or null when none was given.
            this.DebugData = debugData;
            this.ReadBackId = readBackId;
        }

        /// <summary>
        /// Gets a JSON serialized representation of the <see cref="ExternalSyncObjectData"/>.
        /// </summary>
        public string DebugData { get; private set; }

        /// <summary>
        /// Gets the ReadBackId.
        /// </summary>
        public int? ReadBackId { get; private set; }

        /// <summary>
        /// Gets the GuidId.
        /// </summary>
        public Guid? GuidId { get; }

        /// <summary>
        /// Gets the identifier in the target system.
        /// </summary>
        /// <remarks>Used when the source data has being updated in the source system.</remarks>
        public string UpdateId { get; }
    }
}
