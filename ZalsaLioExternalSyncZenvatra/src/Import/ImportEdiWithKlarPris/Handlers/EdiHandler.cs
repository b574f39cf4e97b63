/*
 * Static helpers for one EDI file. TryCreateEdi parses the content and accepts it only when the
 * customer number matches the config. TrySetSupplierNo maps the note's supplier name to a
 * wholesaler from the service list, then to a supplier number.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.ExternalSync.Zenvatra.ApiClient.Import;
using ZalsaLio.ExternalSync.Zenvatra.Import.Models;
using ZalsaLio.ExternalSync.Zenvatra.Import.ImportEdiWithKlarPris.Extensions;
using ZalsaLio.ExternalSync.Zenvatra.Interfaces;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Zenvatra.Import.ImportEdiWithKlarPris.Handlers
{
    public static class EdiHandler
    {
        public static bool TrySetSupplierNo(EdiNoteDto edinote, Dictionary<string, Dictionary<string, int?>> existingSuppliers, IEnumerable<CustomerWholeSaler> klarprisSuppliers, out CustomerWholeSaler wholeSaler)
        {
            var name = edinote.SupplierName;

            // Matches when the note's supplier name begins with the wholesaler's full name,
            // compared case-sensitively; the first such wholesaler in list order wins.
            wholeSaler = klarprisSuppliers.FirstOrDefault(x => name.StartsWith(x.Name));

            if (wholeSaler == null)
            {
                return false;
            }

            // wholeSaler stays set even when this returns false, so callers can still see which
            // wholesaler matched.
            return edinote.IsValidSupplier(existingSuppliers, wholeSaler.Id);
        }

        public static bool TryCreateEdi(
            string content, 
            string file, 
            IZenvatraEdiParser ediParser, 
            IEdiWithArticleImportConfig syncConfig, 
            string DEFAULTSUPPLIERNAME, 
            ILogger<ImportEdiWithKlarPrisSync> logger, 
            out EdiNoteDto edi)
        {
            logger.LogDebug("Edi {DefaultSupplierName}: Start to validate file ({File})", DEFAULTSUPPLIERNAME, file);


            if (!ediParser.TryParse(content, out edi))
            {
                logger.LogDebug("Edi {DefaultSupplierName}: Unable to parse file ({File})", DEFAULTSUPPLIERNAME, file);
                return false;
            }

            // A null or empty CustomerNumber, or a mismatch with the config, rejects the file.
            if (!edi.IsValidCustomer(syncConfig))
            {
                logger.LogDebug("Edi {DefaultSupplierName}: Invalid customer number edi ({File})", DEFAULTSUPPLIERNAME, file);
                return false;
            }

            return true;
        }
    }
}
