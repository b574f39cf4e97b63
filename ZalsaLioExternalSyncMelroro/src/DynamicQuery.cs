/*
 * Parses multi-line filter text into queries of property, operator and values. Lines that fail to
 * parse are skipped silently. A line parses only when it splits into exactly two parts on one
 * operator, with a non-empty left side and at least one non-empty comma-separated value.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace ZalsaLio.ExternalSync.Melroro
{
    public class DynamicQuery
    {
        public string Property { get; }
        public string[] Values { get; }
        public Operator Operator { get; }

        private DynamicQuery(string property, string[] values, Operator @operator)
        {
            Property = property;
            Values = values;
            Operator = @operator;
        }

        /// <summary>
        /// Lazy iterator: nothing is parsed until enumerated, and each enumeration parses the input
        /// again. Null or empty input yields nothing, and lines are split on Environment.NewLine
        /// only.
        /// </summary>
        public static IEnumerable<DynamicQuery> CreateQueriesFromString(string input)
        {
            if (string.IsNullOrEmpty(input))
                yield break;

            string[] lines = Regex.Split(input, Environment.NewLine);

            foreach (var line in lines)
            {
                if(TryCreate(line, out var query))
                {
                    yield return query;
                }
            }
        }


        /// <summary>
        /// TryCreate tries the entries in enumeration order, and the first one whose split gives
        /// two parts decides the query; a line holding "!=" also splits in two on "=".
        /// </summary>
        private static readonly IDictionary<string, Operator> _operators = new Dictionary<string, Operator>
        {
            { "!=", Operator.NotEquals },
            { "=", Operator.Equals },
        };

        private static bool TryCreate(string input, out DynamicQuery dynamicQuery)
        {
            dynamicQuery = null;

            foreach (var firstOperator in _operators)
            {
                // Example: "Status != Done, ,Closed" gives property "Status" with values Done and
                // Closed, the blank value being dropped; "a=b=c" splits into three parts and
                // fails.
                var result = Regex.Split(input, firstOperator.Key);

                if(result.Length == 2)
                {
                    var column = result[0].Trim();
                    var values = result[1].Split(',').Select(x => x.Trim()).Where(x => !string.IsNullOrEmpty(x)).ToArray();

                    if (string.IsNullOrEmpty(column))
                        return false;
                    
                    if (!values.Any())
                        return false;

                    dynamicQuery = new DynamicQuery(column, values, firstOperator.Value);
                    return true;
                }
            }

            return false;
        }
    }
}
