/*
 * A plain settable holder that pairs a company and a document number with raw invoice file bytes.
 */
using ZalsaLio.Core.Services.ImportedInvoiceFile;

namespace ZalsaLio.ExternalSync.VismaNet.Import.CustomerInvoices
{
    public class ImportedInvoiceFileModel : IImportedInvoiceFileModel
    {
        public int? CompanyId { get; set; }
        public int? DocumentNumber { get; set; }
        public byte[] Invoice { get; set; }
    }
}
