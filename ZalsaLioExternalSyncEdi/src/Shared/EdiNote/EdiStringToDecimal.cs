/*
 * Extension methods that turn number strings written with different decimal and group separators
 * into decimal. Both return fallbackvalue on null or unparseable input.
 * ParseCultureIndependentDecimal tests regex shapes in a fixed order, and the first one that
 * matches decides how the string is read. TryParseStringToDecimalByAppropiateCulture instead picks
 * a culture from which separators appear, how often, and where the last one sits.
 * GetAppropriateCulture maps a culture name to a CultureInfo for the second method.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;

namespace ZalsaLio.ExternalSync.Edi.Shared.EdiNote
{
    public static class EdiStringToDecimal
    {
        /// <summary>
        /// Because the shapes overlap, their order decides the meaning. Input that matches no
        /// shape, such as "abc" or "1.2.3", returns fallbackvalue.
        /// </summary>
        public static decimal ParseCultureIndependentDecimal(this string dec, decimal fallbackvalue = 0m)
        {
            if (dec == null)
            {
                return fallbackvalue;
            }

            // Starts from a culture-neutral format so that only the separators set in each branch
            // matter.
            var format = new NumberFormatInfo();

            // Handles a leading separator with no zero: ",5" gives 0.5 and "-.25" gives -0.25.
            if (dec.StartsWith(".") || dec.StartsWith("-.") || dec.StartsWith(",") || dec.StartsWith("-,"))
            {
                // Special case primarily for scandinavian which can have an initial decimal without leading zero
                format.NumberDecimalSeparator = dec.Contains(".") ? "." : ",";
                if (decimal.TryParse(dec, NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint,
                        format, out var decimalValue))
                {
                    return decimalValue;
                }
                return fallbackvalue;
            }

            // Attempts negative, positive or whole
            if (Regex.Match(dec, @"^-?\d+$").Success)
            {
                // Only an optional minus and digits reach here, so "-42" gives -42. Parsing can
                // still fail past the decimal range, which returns the fallback.
                if (decimal.TryParse(dec, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out decimal decimalValue))
                {
                    return decimalValue;
                }
                return fallbackvalue;
            }

            // "Swedish" format (1234,56) and other non-thousand separator
            if (Regex.Match(dec, @"^-?\d{1,3}(?:\d{3})*([.,]\d+)$").Success)
            {
                // Ungrouped digits with one '.' or ',' decimal part: "1234,56" and "1234.56" both
                // give 1234.56. Because this test runs before the English one, "1,234" is read as
                // 1.234, not 1234.
                format.NumberDecimalSeparator = dec.Contains('.') ? "." : ",";
                if (decimal.TryParse(dec, NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint,
                        format, out decimal decimalValue))
                {
                    return decimalValue;
                }
                return fallbackvalue;
            }

            // "English" format (1,234.56)
            if (Regex.Match(dec, @"^-?\d{1,3}(,\d{3})*(\.\d+)?$").Success)
            {
                // Only grouping that the test above did not claim arrives here. For example,
                // "1,234.56" gives 1234.56 and "12,345,678" gives 12345678.
                format.NumberDecimalSeparator = ".";
                format.NumberGroupSeparator = ",";
                if (decimal.TryParse(dec,
                        NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands,
                        format, out var decimalValue))
                {
                    return decimalValue;
                }
                return fallbackvalue;
            }

            // "continental" format (1.234,56)
            if (Regex.Match(dec, @"^-?\d{1,3}(\.\d{3})*(,\d+)?$").Success)
            {
                // For example, "1.234,56" gives 1234.56 and "1.234.567" gives 1234567. A single
                // ".234" group was already read as a decimal above.
                format.NumberDecimalSeparator = ",";
                format.NumberGroupSeparator = ".";
                if (decimal.TryParse(dec,
                        NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands,
                        format, out decimal decimalValue))
                {
                    return decimalValue;
                }
                return fallbackvalue;
            }

            // A space separated numeric string
            if (Regex.Match(dec, @"^-?\d{1,3}([\s]\d{3})*([.,]\d+)?$").Success)
            {
                // Space-grouped input, such as "1 234,56" giving 1234.56 or "12 345.5" giving
                // 12345.5.
                format.NumberDecimalSeparator = dec.Contains(".") ? "." : ",";
                format.NumberGroupSeparator = " ";
                if (decimal.TryParse(dec,
                        NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands,
                        format, out decimal decimalValue))
                {
                    return decimalValue;
                }
                return fallbackvalue;
            }
            // No shape matched.
            return fallbackvalue;
        }

        /// <summary>
        /// Chooses a culture from the separators present and parses with NumberStyles.Any, so the
        /// chosen culture's rules for signs, whitespace and symbols apply.
        /// </summary>
        public static decimal TryParseStringToDecimalByAppropiateCulture(this string decinput, decimal fallbackvalue)
        {
            if (decinput == null)
            {
                return fallbackvalue;
            }
            var val = fallbackvalue;
            bool parsed;

            if (decinput.Contains(".") && decinput.Contains(","))
            {
                // When both separators appear, the later one is taken as the decimal separator.
                // "1.234,5" goes to it-IT and "1,234.5" goes to en-US, and both give 1234.5.
                var lastcomma = decinput.LastIndexOf(',');
                var lastdot = decinput.LastIndexOf('.');
                if (lastcomma > lastdot)
                {
                    parsed = decimal.TryParse(decinput, NumberStyles.Any, CultureInfo.GetCultureInfo("it-IT"), out val);
                }
                else
                {
                    parsed = decimal.TryParse(decinput, NumberStyles.Any, CultureInfo.GetCultureInfo("en-US"), out val);
                }
            }
            else if (decinput.Contains(","))
            {
                // Several commas can only be grouping, so "1,234,567" gives 1234567 under en-US. A
                // single comma, as in "12,5", is read as a decimal under sv-SE and gives 12.5.
                if (decinput.Count(t => t == ',') > 1)
                {
                    parsed = decimal.TryParse(decinput, NumberStyles.Any, CultureInfo.GetCultureInfo("en-US"), out val);
                }
                else
                {
                    parsed = decimal.TryParse(decinput, NumberStyles.Any, CultureInfo.GetCultureInfo("sv-SE"), out val);
                }
            }
            else if (decinput.Contains("."))
            {
                // Several dots are treated as grouping: "1.234.567" gives 1234567 under it-IT. A
                // single dot is a decimal under the adjusted en-GB format below, so "12.5" gives
                // 12.5.
                if (decinput.Count(t => t == '.') > 1)
                {
                    parsed = decimal.TryParse(decinput, NumberStyles.Any, GetAppropriateCulture("it-IT"), out val);
                }
                else
                {
                    parsed = decimal.TryParse(decinput, NumberStyles.Any, new CultureInfo("en-GB")
                    {
                        NumberFormat =
                        {
                            NumberDecimalSeparator = ".",
                            NumberGroupSeparator = " "
                        }
                    }, out val);
                }
            }
            else if (decinput.Split(' ').Last().Length < 3)
            {
                // With no '.' or ',', a last space-separated part shorter than three characters,
                // such as "42", is parsed with the invariant culture.
                parsed = decimal.TryParse(decinput, NumberStyles.Any, CultureInfo.InvariantCulture, out val);
            }
            else
            {
                // Longer digit runs, such as "1234", are parsed under sv-SE.
                parsed = decimal.TryParse(decinput, NumberStyles.Any, CultureInfo.GetCultureInfo("sv-SE"), out val);
            }
            // TryParse leaves 0 in val on failure, so this check is what returns fallbackvalue.
            return parsed ? val : fallbackvalue;
        }

        /// <summary>
        /// Matches "sv-SE" exactly and the other names by prefix; any other name gives
        /// InvariantCulture. The method above calls it with "it-IT".
        /// </summary>
        private static CultureInfo GetAppropriateCulture(string input)
        {
            if (input.Equals("sv-SE"))
            {
                return CultureInfo.CreateSpecificCulture("sv-SE");
            }

            if (input.StartsWith("en-US"))
            {
                return CultureInfo.CreateSpecificCulture("en-US");
            }
            if (input.StartsWith("it-IT"))
            {
                return CultureInfo.CreateSpecificCulture("it-IT");
            }

            // Same adjusted en-GB format as the inline one above: '.' as decimal, space as group
            // separator.
            if (input.StartsWith("en-GBCustom"))
            {
                // GB that use space as group separator
                return new CultureInfo("en-GB")
                {
                    NumberFormat =
                    {
                        NumberDecimalSeparator = ".",
                        NumberGroupSeparator = " "
                    }
                };
            }

            return CultureInfo.InvariantCulture;
        }
    }
}
