/*
 * Shared helpers for the invoice line parsers: lenient decimal parsing, a digits-only check and
 * length-capped string truncation.
 */
using System;

using System.Text.Json;

namespace ZalsaLio.Infrastructure.SupplierInvoice
{
    public static class Utils
    {
        static readonly System.Globalization.NumberFormatInfo FormatInfo = new global::System.Globalization.NumberFormatInfo()
        {
            NumberDecimalSeparator = "."
        };

        public static decimal? ParseDecimal(string value)
        {
            if (string.IsNullOrWhiteSpace(value)) return null;
            // Commas become dots so either decimal mark parses under the dot-based format, so
            // "12,5" gives 12.5. Text that still fails to parse yields null.
            value = value.Replace(",", ".");
            if(!decimal.TryParse(value, System.Globalization.NumberStyles.Any, FormatInfo, out decimal dec)) return null;
            return dec;
        }

        public static bool IsNumeric(string value)
        {
            if (string.IsNullOrWhiteSpace(value)) return false;

            foreach(var c in value)
            {
                // Only the characters 0 to 9 pass, so signs, spaces and decimal points make the
                // result false.
                if (c < '0') return false;
                if (c > '9') return false;
            }

            return true;
        }

        public static string Truncate(this string value, int maxLength)
        {
            // Blank input becomes null rather than an empty string, and longer text keeps its
            // first maxLength characters.
            if (string.IsNullOrWhiteSpace(value)) return null;

            if (value.Length > maxLength) return value.Substring(0, maxLength);

            return value;
        }
    }
}
