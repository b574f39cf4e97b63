/*
 * Holds one supplier invoice's raw bytes in InvoiceBlob, together with its record Id, supplier
 * name, invoice number and a document number that may be null.
 */
using ZalsaLio.EntityFramework.Export.Models.InternalInvoice;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Agresso.Export.Models.InternalInvoice;
using System.Xml.Serialization;
using ZalsaLio.Core.Types.Extensions.String;
using ZalsaLio.Core.Types;
using ZalsaLio.Core.Types.Enums;
using Serilog;
using ZalsaLio.Core.Types.Extensions.XElement.Deserialize;
using ZalsaLio.Core.Types.Extensions.Object;
using ZalsaLio.Core.Types.Extensions.DateTime;
using System.Security.Policy;

namespace ZalsaLio.ExternalSync.Agresso.Export
{
    public class SupplierInvoiceBlobDtoResult
    {
        public int Id { get; set; }
        public string SupplierName { get; set; }
        public string InvoiceNumber { get; set; }
        public int? DocumentNo { get; set; }
        /// <summary>
        /// The content is kept only as bytes, with no file type or encoding recorded alongside it.
        /// </summary>
        public byte[] InvoiceBlob { get; set; }
    }
}
