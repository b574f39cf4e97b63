/*
 * Specialises the shared EDI file import for Beijer. Files are read as UTF-8 and "BEIJER
 * BYGGMATERIAL AB" is the default supplier name; every other step is left to BaseEdiFileImport.
 */
using System.IO.Abstractions;
using System.Text;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.ExternalSync.Edi.Shared;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Beijer.EdiNote;

public class BeijerEdiImport : BaseEdiFileImport
{
    public BeijerEdiImport(
        IEdiImportConfig config, 
        IEdiParser ediParser,
        IFileSystem fileSystem, 
        IEdiService ediService, 
        IPriceUpdater priceUpdater, 
        ISupplierNameResolver supplierNameResolver, 
        ILogger<BaseEdiFileImport> logger) : 
        base(config, ediParser, fileSystem, ediService, priceUpdater, supplierNameResolver, logger)
    {
        // Beijer files are read as UTF-8, where the Ahlsell import uses code page 1252.
        DefaultEncoding = Encoding.UTF8;
    }

    protected override string DefaultSupplierName => "BEIJER BYGGMATERIAL AB";
}
