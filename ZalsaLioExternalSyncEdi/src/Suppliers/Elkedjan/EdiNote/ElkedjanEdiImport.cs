/*
 * Plugs the Elkedjan supplier into the shared EDI file import. All import behaviour comes from
 * BaseEdiFileImport, and the constructor passes every dependency through to it unchanged.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.ExternalSync.Edi.Shared;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using System.IO.Abstractions;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Elkedjan.EdiNote
{
    public class ElkedjanEdiImport : BaseEdiFileImport
    {
        /// <summary>
        /// This supplier name is read by the base import, and it is the only thing this subclass
        /// adds.
        /// </summary>
        protected override string DefaultSupplierName => "Svenska Elkedjan AB";

        public ElkedjanEdiImport(
            IEdiImportConfig config,
            IEdiParser ediParser,
            IFileSystem fileSystem,
            IEdiService ediService,
            IPriceUpdater priceUpdater,
            ISupplierNameResolver supplierNameResolver,
            ILogger<BaseEdiFileImport> logger)
            : base(config, ediParser, fileSystem, ediService, priceUpdater, supplierNameResolver, logger) { }
    }
}
