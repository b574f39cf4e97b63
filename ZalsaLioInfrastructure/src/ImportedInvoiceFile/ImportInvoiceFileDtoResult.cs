/*
 * An empty result type that carries no data; a returned instance only tells the caller that Import
 * finished.
 */
using ZalsaLio.Core.Infrastructure.ImportedInvoiceFile;

namespace ZalsaLio.Infrastructure.ImportedInvoiceFile
{
    public class ImportInvoiceFileDtoResult : IImportInvoiceFileDtoResult
    {
        public ImportInvoiceFileDtoResult()
        {

        }
    }
}
