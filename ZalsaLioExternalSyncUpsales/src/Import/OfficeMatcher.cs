/*
 * Resolves free-text office input to an office id. Create parses a setting with one
 * "OfficeName=alias1,alias2" entry per line into a case-insensitive alias-to-name dictionary.
 * FindOfficeId first looks the whole input up as an alias. When the alias is found, it returns the
 * office whose name equals the mapped name; otherwise it returns the first office whose name
 * occurs inside the input.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.Upsales.Import
{
    public class OfficeMatcher
    {
        private readonly Dictionary<string, string> _dictionary;
        private readonly office[] _offices;

        private OfficeMatcher(Dictionary<string, string> dictionary, office[] offices)
        {
            _dictionary = dictionary;
            _offices = offices;
        }

        public static OfficeMatcher Create(string officeAliasSetting, office[] offices)
        {
            var dictionary = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

            // Lines without "=" are skipped, text after a second "=" is ignored, and aliases are
            // not trimmed. An alias seen twice keeps its first office instead of throwing.
            foreach (var officeWithAlias in Regex.Split(officeAliasSetting, Environment.NewLine))
            {
                if (officeWithAlias.Contains("="))
                {
                    var parts = officeWithAlias.Split('=');
                    var officeName = parts[0];
                    var officeAliases = parts[1].Split(',').ToList();
                    foreach (var @alias in officeAliases.Where(@alias => !dictionary.ContainsKey(@alias))) dictionary.Add(@alias, officeName);
                }

            }

            return new OfficeMatcher(dictionary, offices);
        }

        public int? FindOfficeId(string input)
        {
            if (string.IsNullOrEmpty(input)) return null;

            // Substring fallback: input "Oslo North" matches an office named "Oslo", and earlier
            // offices in the array win when several fit; null when none do.
            if(!_dictionary.TryGetValue(input, out var officeName)) return _offices.FirstOrDefault(x => input.ToLower().IndexOf(x.str_name.ToLower(), StringComparison.OrdinalIgnoreCase) > -1)?.id;

            // An alias whose mapped name matches no office returns null without trying the
            // substring search.
            return _offices.FirstOrDefault(x => x.str_name.Equals(officeName, StringComparison.OrdinalIgnoreCase))?.id;
        }
    }
}
