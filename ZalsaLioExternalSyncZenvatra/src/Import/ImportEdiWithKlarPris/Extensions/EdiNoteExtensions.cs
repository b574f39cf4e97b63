/*
 * Validation checks on a parsed EDI note, made against the sync config and against a supplier
 * table keyed by wholesaler id as a string.
 */
using ZalsaLio.ExternalSync.Zenvatra.Import.Models;
using ZalsaLio.ExternalSync.Zenvatra.Interfaces;
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Zenvatra.Import.ImportEdiWithKlarPris.Extensions
{
    public static class EdiNoteExtensions
    {
        public static bool IsValidCustomer(this EdiNoteDto ediNoteDto, IEdiWithArticleImportConfig _config)
        {
            // The customer match is exact apart from letter case; surrounding spaces are not
            // trimmed.
            if (string.IsNullOrEmpty(ediNoteDto.CustomerNumber)) { return false; }

            if (ediNoteDto.CustomerNumber.Equals(_config.CustomerNumber, StringComparison.OrdinalIgnoreCase) == false) { return false; }

            return true;
        }

        /// <summary>
        /// Succeeds on the first supplier entry whose key prefix matches and that has a number. As
        /// a side effect it writes that number into SupplierNumber, which ArticleHandler later
        /// copies into SupplierNo.
        /// </summary>
        public static bool IsValidSupplier(this EdiNoteDto ediNoteDto, Dictionary<string, Dictionary<string, int?>> suppliers, int wholeSalerId)
        {
            var name = ediNoteDto.SupplierName;

            if (String.IsNullOrEmpty(name)) { return false; }
            // Wholesaler id 7 is looked up under the key "7".
            if (!suppliers.ContainsKey(wholeSalerId.ToString())) { return false; }
            
            foreach (var item in suppliers[wholeSalerId.ToString()])
            {
                // Uses the same four-character, case-insensitive prefix rule as
                // ValidateArticleCategory. A shorter key is compared whole.
                var substring = item.Key.Substring(0, Math.Min(4, item.Key.Length));

                if (name.ToLower().StartsWith(substring.ToLower()) && item.Value.HasValue)
                {
                    ediNoteDto.SupplierNumber = item.Value.Value;
                    return true;
                }
            }

            return false;
        }
    }
}
