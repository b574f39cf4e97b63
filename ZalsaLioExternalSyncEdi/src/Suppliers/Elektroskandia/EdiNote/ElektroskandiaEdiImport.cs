/*
 * Adapts the shared EDI file import for Elektroskandia, with UTF-8 as the default encoding. The
 * names Elektroskandia and Sonepar are treated as the same supplier. If both the expected supplier
 * name and the note's supplier name begin with either alias, ignoring case, the note is accepted.
 * Otherwise the base class's supplier-name check decides.
 */
using System;
using System.IO.Abstractions;
using System.Linq;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.ExternalSync.Edi.Shared;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using Microsoft.Extensions.Logging;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Elektroskandia.EdiNote
{
    public class ElektroskandiaEdiImport : BaseEdiFileImport
    {
        /// <summary>
        /// Prefixes counted as one supplier; matching uses StartsWith, so "Sonepar Sverige AB"
        /// counts as an alias.
        /// </summary>
        private static readonly string[] SupplierNameAliases =
        {
            "Elektroskandia",
            "Sonepar"
        };

        public ElektroskandiaEdiImport(IEdiImportConfig config,
                                       IEdiParser ediParser,
                                       IFileSystem fileSystem,
                                       IEdiService ediService,
                                       IPriceUpdater priceUpdater,
                                       ISupplierNameResolver supplierNameResolver,
                                       ILogger<BaseEdiFileImport> logger) : base(config,
                                                                                 ediParser,
                                                                                 fileSystem,
                                                                                 ediService,
                                                                                 priceUpdater,
                                                                                 supplierNameResolver,
                                                                                 logger)
            => DefaultEncoding = System.Text.Encoding.UTF8;

        protected override string DefaultSupplierName => "Elektroskandia";

        protected override bool IsValidSupplierName(Shared.EdiNote.Edi edi, string supplierName)
        {
            // Example: expected "Elektroskandia" and a note from "SONEPAR AB" are both aliases, so
            // this returns true even though neither name contains the other.
            if (IsSupplierNameAlias(supplierName) && IsSupplierNameAlias(edi.SupplierName))
                return true;

            // Pairs where either name is not an alias fall through to the ordinary base
            // comparison.
            return base.IsValidSupplierName(edi, supplierName);
        }

        private static bool IsSupplierNameAlias(string name)
        {
            return SupplierNameAliases.Any(alias
                => name.StartsWith(alias, StringComparison.OrdinalIgnoreCase));
        }
    }
}
