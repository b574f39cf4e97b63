/*
 * Configures the shared EDI file import for the supplier Dahl. The constructor passes every
 * dependency to BaseEdiFileImport and sets DefaultEncoding to code page 1252. Two overrides
 * tighten the checks the base import applies to each parsed note. The customer check needs the
 * note's customer number to start with the configured one. The supplier check needs the note's
 * supplier name to contain the expected name.
 */
using System;
using System.IO.Abstractions;
using System.Linq;
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.ExternalSync.Edi.Shared;
using ZalsaLio.ExternalSync.Edi.Shared.EdiNote;
using Microsoft.Extensions.Logging;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Dahl.EdiNote
{
    public class DahlEdiImport : BaseEdiFileImport
    {
        protected override string DefaultSupplierName => "Dahl";

        public DahlEdiImport(IEdiImportConfig config,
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
            => DefaultEncoding = System.Text.Encoding.GetEncoding(1252);

        protected override bool IsValidCustomer(Shared.EdiNote.Edi edi)
        {
            // A note with no customer number is rejected before the prefix test runs.
            if (string.IsNullOrEmpty(edi.CustomerNumber))
            {
                return false;
            }

            // Prefix match ignoring case: with a configured number of "1234", a note with "123456"
            // passes and one with "561234" fails.
            return edi.CustomerNumber.StartsWith(_config.CustomerNumber, StringComparison.OrdinalIgnoreCase);
        }

        protected override bool IsValidSupplierName(Shared.EdiNote.Edi edi, string supplierName)
        {
			// A note with no supplier name is always rejected.
			if (edi.SupplierName == null)
			{
				return false;
			}

			// Both names are upper-cased with the current culture, so the match is a
			// case-insensitive substring test. For example, an expected "Dahl" matches "AB DAHL
			// SVERIGE".
			return edi.SupplierName.ToUpper().Contains(supplierName.ToUpper());
		} 
    }
}
