/*
 * Onninen's variant of the shared EDI file import. It adds only a supplier name and a different
 * default text encoding, and leaves all import steps to BaseEdiFileImport.
 */
using System.IO.Abstractions;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.ExternalSync.Edi.Shared;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Onninen.EdiNote
{
    public class OnninenEdiImport : BaseEdiFileImport
    { 
        public OnninenEdiImport(
            IEdiImportConfig config,
            IEdiParser ediParser,
            IFileSystem fileSystem,
            IEdiService ediService,
            IPriceUpdater priceUpdater,
            ISupplierNameResolver supplierNameResolver,
            ILogger<BaseEdiFileImport> logger
        ) : base(config, ediParser, fileSystem, ediService, priceUpdater, supplierNameResolver, logger)
        {
            // Windows code page 1252. Because it is set after the base constructor ran, it
            // overrides any default assigned there.
            DefaultEncoding = System.Text.Encoding.GetEncoding(1252);
        }
        protected override string DefaultSupplierName => "Onninen AB";
    }
}
