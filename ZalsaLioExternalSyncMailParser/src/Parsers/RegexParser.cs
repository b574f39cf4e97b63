using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using ZalsaLio.ExternalSync.MailParser.Interfaces;

namespace ZalsaLio.ExternalSync.MailParser.Parsers
{
    /// <summary>
    /// Picks the parser of the first factory that applies to the text and pattern; null when none does.
    /// </summary>
    public class ParserStrategy : IParserStrategy
    {
        private readonly IEnumerable<IParserFactory> _factories;

        public ParserStrategy(IEnumerable<IParserFactory> factories)
        {
            _factories = factories;
        }

        public IParserProvider Create(string input, string pattern) => _factories.FirstOrDefault(x => x.AppliesTo(input, pattern))?.Create(input, pattern);
    }

    /// <summary>
    /// Applies to a pattern that is a regular expression.
    /// </summary>
    public class RegexParserFactory : IParserFactory
    {
        public bool AppliesTo(string input, string pattern)
        {
            if (string.IsNullOrEmpty(pattern))
            {
                return false;
            }

            try
            {
                new Regex(pattern);
                return true;
            }
            catch (ArgumentException)
            {
                return false;
            }
        }

        public IParserProvider Create(string input, string pattern) => new RegexParserProvider(pattern);
    }

    /// <summary>
    /// Matches the pattern on the text; each named group that matched fills the text property of the same name
    /// (case-insensitively), e.g. (?&lt;Description&gt;.+) fills Description. No match gives false.
    /// </summary>
    public class RegexParserProvider : IParserProvider
    {
        private readonly Regex _regex;

        public RegexParserProvider(string pattern)
        {
            _regex = new Regex(pattern);
        }

        public bool TryParse<T>(string input, out T result)
        {
            result = default;
            var match = _regex.Match(input ?? "");
            if (!match.Success)
            {
                return false;
            }

            result = Activator.CreateInstance<T>();
            foreach (var name in _regex.GetGroupNames().Where(x => match.Groups[x].Success))
            {
                var property = typeof(T).GetProperty(name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
                if (property != null && property.PropertyType == typeof(string))
                {
                    property.SetValue(result, match.Groups[name].Value.Trim());
                }
            }
            return true;
        }
    }
}
