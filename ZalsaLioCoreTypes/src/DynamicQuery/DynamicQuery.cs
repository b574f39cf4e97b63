/*
 * Parses multi-line text into equality queries, one per line of the form Property=value1,value2.
 * Lines are split on Environment.NewLine, and any line without exactly one '=' is dropped. Each
 * kept line yields a DynamicQuery whose value is a string array, so its expressions use the
 * contains path.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using ZalsaLio.Core.Types.Extensions.String;

namespace ZalsaLio.Core.Types.DynamicQuery
{
    public class DynamicQuery : BaseDynamicQuery
    {
        public DynamicQuery(string propertyName, object value,DynamicQueryOperator dynamicQueryOperator = DynamicQueryOperator.Equals) 
            : base(propertyName, value,dynamicQueryOperator)
        {
        }

        public static IEnumerable<DynamicQuery> ReadQueriesFromString(string input)
        {
            if (string.IsNullOrEmpty(input))
            {
                return Enumerable.Empty<DynamicQuery>();
            }
            
            // Example: "Status = 1, 2" gives property "Status" and values { "1", "2" }, while
            // "Status=" gives { "" }. The result is lazy, so each enumeration creates new queries.
            // Text that uses other line breaks stays one line.
            return Regex.Split(input, Environment.NewLine).Where(IsValidQuery).Select(x => new DynamicQuery(GetProperty(x),GetValues(x)));
        }

        private static bool IsValidQuery(string input)
        {
            return input.Count(c => c == '=') == 1;
        }

        private static string[] GetValues(string input)
        {
            return input.Split('=')[1].Split(',').Select(x=> x.Trim()).ToArray();
        }

        private static string GetProperty(string input)
        {
            return input.Split('=')[0].Trim();
        }



    }
}
