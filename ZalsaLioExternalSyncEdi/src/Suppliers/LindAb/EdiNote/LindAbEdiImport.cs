/*
 * Lindab's variant of the shared EDI file import. It differs from the base class only in its
 * supplier name and in the default text encoding set by its constructor.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.ExternalSync.Edi.Shared;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using System.IO.Abstractions;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.LindAb.EdiNote
{
    public class LindAbEdiImport : BaseEdiFileImport
    {
        public LindAbEdiImport(IEdiImportConfig config,
            IEdiParser ediParser,
            IFileSystem fileSystem,
            IEdiService ediService,
            IPriceUpdater priceUpdater,
            ISupplierNameResolver supplierNameResolver,
            ILogger<BaseEdiFileImport> logger)
            : base(config, ediParser, fileSystem, ediService, priceUpdater, supplierNameResolver, logger)
        
        {
            // Windows code page 1252. Because it is assigned after the base constructor has
            // finished, it replaces any default set there.
            DefaultEncoding = System.Text.Encoding.GetEncoding(1252);
        }
        protected override string DefaultSupplierName  => "Lindab";
    }
}
