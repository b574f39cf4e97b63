using System;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;

namespace ZalsaLio.ExternalSync.Zenvatra.Import.ImportEdiWithKlarPris.Extensions
{
    public static class EdiNoteStringToDecimal
    {
        /// <summary>
        /// Tries the patterns in order and returns fallbackvalue for null, an unmatched format or a
        /// failed parse. Leading "+" or surrounding spaces match no pattern.
        /// </summary>
        public static decimal ParseCultureIndependentDecimal(this string dec, decimal fallbackvalue)
        {
            if (dec == null)
                return fallbackvalue;


            // A fresh NumberFormatInfo is used, so the machine culture never affects the result.
            NumberFormatInfo format = new NumberFormatInfo();

            // A leading separator is always decimal, e.g. ".5" gives 0.5 and "-,5" gives -0.5.
            if (dec.StartsWith(".") || dec.StartsWith("-.") || dec.StartsWith(",") || dec.StartsWith("-,"))
            {
                format.NumberDecimalSeparator = dec.Contains(".") ? "." : ",";

                // try to parse using above separator
                return decimal.TryParse(dec,
                        NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint,
                        format, out decimal rt)
                    ? rt
                    : fallbackvalue;
            }

            //No thousand or decimal separators
            string match1 = @"^-?\d+$";
            // Plain integers such as "-42" give -42.
            Match m1 = Regex.Match(dec, match1);

            if (m1.Success)
            {
                //try to parse with invariant culture
                return decimal.TryParse(dec,
                    NumberStyles.AllowLeadingSign,
                    CultureInfo.InvariantCulture,
                    out decimal rt)
                    ? rt
                    : fallbackvalue;
            }

            //No thousand separators, dot or comma as decimal separator
            string match1a = @"^-?\d{1,3}(?:\d{3})*([.,]\d+)$";
            // This is checked before the thousand-separator patterns, so a single separator is
            // always decimal. "1,234" and "1.234" both give 1.234, not 1234.
            Match m1a = Regex.Match(dec, match1a);

            if (m1a.Success)
            {
                format.NumberDecimalSeparator = dec.Contains(".") ? "." : ",";

                // try to parse using above separator
                return decimal.TryParse(dec,
                        NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint,
                        format, out decimal rt)
                    ? rt
                    : fallbackvalue;
            }

            //Comma as thousand separator and dot as decimal separator
            string match2 = @"^-?\d{1,3}(,\d{3})*(\.\d+)?$";
            // Reached only with two or more groups, e.g. "1,234,567.8" gives 1234567.8.
            Match m2 = Regex.Match(dec, match2);

            if (m2.Success)
            {
                format.NumberDecimalSeparator = ".";
                format.NumberGroupSeparator = ",";

                // try to parse using above separators
                return decimal.TryParse(dec,
                        NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands,
                        format, out decimal rt)
                    ? rt
                    : fallbackvalue;
            }

            //Dot as thousand separator and comma as decimal separator
            string match3 = @"^-?\d{1,3}(\.\d{3})*(,\d+)?$";
            // For example, "1.234.567,8" gives 1234567.8.
            Match m3 = Regex.Match(dec, match3);

            if (m3.Success)
            {
                format.NumberDecimalSeparator = ",";
                format.NumberGroupSeparator = ".";

                // try to parse using above separators
                return decimal.TryParse(dec,
                        NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands,
                        format, out decimal rt)
                    ? rt
                    : fallbackvalue;
            }

            //Whitespace as thousand separator, dot or comma as decimal separator
            string match4 = @"^-?\d{1,3}([\s]\d{3})*([.,]\d+)?$";
            // For example, "1 234 567,5" gives 1234567.5. The group separator is set to a plain
            // space only.
            Match m4 = Regex.Match(dec, match4);

            if (m4.Success)
            {                
                format.NumberDecimalSeparator = dec.Contains(".") ? "." : ",";
                format.NumberGroupSeparator = " ";

                // try to parse using above separators
                return decimal.TryParse(dec,
                        NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands,
                        format, out decimal rt)
                    ? rt
                    : fallbackvalue;
            }

            //value does not match any known format
            return fallbackvalue;
        }
    }
}
