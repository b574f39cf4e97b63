/*
 * Parses one filter line of the form property, operator, comma-separated values into an immutable
 * row, and formats that row as a clause using two-letter operator words. Parse tries each known
 * operator token in turn and throws ArgumentException when no token fits, or when the property or
 * the value list comes out empty. FormatTo appends the clause to a shared builder, which is how
 * DynamicQuery joins several rows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Operator = ZalsaLio.Core.Types.DynamicQuery.DynamicQueryOperator;

namespace ZalsaLio.ExternalSync.Planon
{
    public class DynamicQueryRow
    {
        public string Property { get; }
        public string[] Values { get; }
        public Operator Operator { get; }

        private DynamicQueryRow(string property, string[] values, Operator @operator)
        {
            Property = property;
            Values = values;
            Operator = @operator;
        }

        public static DynamicQueryRow Parse(string input)
        {
            // "!=" must be tried before "=": splitting "a != 1" on "=" would also give two parts,
            // with the property "a !".
            foreach (var entry in _operators)
            {
                var split = Regex.Split(input, entry.Key);
                // Text with the token zero times or more than once, such as "a = b = c", does not
                // give two parts, so the next token is tried.
                if (split.Length != 2)
                    continue;

                var property = split[0].Trim();
                // Values are comma-separated, trimmed, and empty entries are dropped, so "1, ,2"
                // gives ["1", "2"] and " , " gives none.
                var values = split[1].Split(',').Select(x => x.Trim()).Where(x => !String.IsNullOrEmpty(x)).ToArray();

                if (String.IsNullOrEmpty(property))
                    throw new ArgumentException($"DynamicQuery: Property name cannot be empty: '{input}'");

                if (!values.Any())
                    throw new ArgumentException($"DynamicQuery: Values cannot be empty: '{input}'");

                return new DynamicQueryRow(property, values, entry.Value);
            }

            throw new ArgumentException($"DynamicQuery: Invalid operator: '{input}'");
        }
        public void FormatTo(StringBuilder sb)
        {
            // Throws for any operator outside the six mapped below.
            var op = FormatOperator(Operator);

            // Property "status" with values "1" and "2" under Equals gives "(status eq 1 or status
            // eq 2)".
            var joined = string.Join(" or ", Values.Select(x => $"{Property} {op} {x}"));
            // Only a multi-value group is wrapped in parentheses, so it stays one unit when
            // DynamicQuery joins rows with " and "; a single value gives "status eq 1".
            sb.Append(Values.Length > 1 ? $"({joined})" : joined);
        }
        private static string FormatOperator(Operator @operator)
        {
            switch (@operator)
            {
                case Operator.Equals:
                    return "eq";
                case Operator.NotEquals:
                    return "ne";
                case Operator.GreaterOrEqualThan:
                    return "ge";
                case Operator.GreaterThan:
                    return "gt";
                case Operator.LessThan:
                    return "lt";
                case Operator.LessOrEqualThan:
                    return "le";
                default:
                    throw new ArgumentException($"Unsupported operator '{@operator}'");
            }
        }

        /// <summary>
        /// Only these two tokens are recognised by Parse. The keys are used as regex patterns by
        /// Regex.Split.
        /// </summary>
        private static readonly IDictionary<string, Operator> _operators = new Dictionary<string, Operator>
        {
            [@"!="] = Operator.NotEquals,
            [@"="] = Operator.Equals,
        };
    }
}
