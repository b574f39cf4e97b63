/*
 * Specialises the shared EDI file import for Ahlsell, using "Ahlsell" as the default supplier name
 * and Windows-1252 as the file encoding.
 */
using System.IO.Abstractions;
using System.Text;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.ExternalSync.Edi.Shared;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Ahlsell.EdiNote;

public class AhlsellEdiImport : BaseEdiFileImport
{
    protected override string DefaultSupplierName => "Ahlsell";

    public AhlsellEdiImport(IEdiImportConfig config, IEdiParser ediParser, IFileSystem fileSystem, IEdiService ediService, IPriceUpdater priceUpdater, ISupplierNameResolver supplierNameResolver, ILogger<BaseEdiFileImport> logger) : base(config, ediParser, fileSystem, ediService, priceUpdater, supplierNameResolver, logger)
    {
        // On .NET Core and later, code page 1252 is only available once CodePagesEncodingProvider
        // has been registered; otherwise this call throws.
        DefaultEncoding = Encoding.GetEncoding(1252);
    }
}
