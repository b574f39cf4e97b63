/*
 * Turns a list of DynamicQuery filters into a SQL fragment that follows an existing WHERE
 * condition. Each filter whose Property is one of six known names maps to a column and becomes an
 * equality, inequality, IN or NOT IN test, and filters with unknown properties are skipped. The
 * result starts with " AND " and joins all tests with AND, or is empty when no filter applies.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    public class TransformDynamicQueries
    {
        private readonly IEnumerable<DynamicQuery> _queries;

        public TransformDynamicQueries(IEnumerable<DynamicQuery> queries)
        {
            _queries = queries;
        }

        public string ToSqlWhere()
        {
            var queriesSource = new List<string>();

            if (!_queries.Any())
            {
                return string.Empty;
            }

            foreach (var dynamicQuery in _queries)
            {
                var dbColumn = string.Empty;
                // Declared inside the loop so the quoting override for the external-system column
                // applies to that filter only; by default "5" renders as 5 and a non-integer such
                // as "x" renders as NULL.
                Func<string, string> dbValue = (string x) =>
                    int.TryParse(x, NumberStyles.Integer, CultureInfo.InvariantCulture, out var number)
                        ? number.ToString(CultureInfo.InvariantCulture)
                        : "NULL";

                switch (dynamicQuery.Property)
                {
                    case "project_custom1":
                        dbColumn = "project.int_custom1";
                        break;
                    case "project_custom2":
                        dbColumn = "project.int_custom2";
                        break;
                    case "project_custom8":
                        dbColumn = "project.int_custom8";
                        break;
                    case "workorder_ordertype":
                        dbColumn = "workorder.int_ordertype";
                        break;
                    case "workorder_status":
                        dbColumn = "workorder.int_status";
                        break;
                    case "workorder_externalsystem":
                        // ISNULL makes a NULL column compare as an empty string.
                        dbColumn = "ISNULL(workorder.str_external_system, '')";
                        // Doubling quotes turns a'b into 'a''b'.
                        dbValue = (string x) => $"'{x?.Replace("'", "''")}'"; // escape for sql
                        break;
                }

                if (!string.IsNullOrEmpty(dbColumn))
                {
                    switch (dynamicQuery.Operator)
                    {
                        case Operator.Equals:
                            // Example: workorder_status with values 3 and 5 yields
                            // "workorder.int_status IN (3,5 ) ", and with the single value 3 it
                            // yields "workorder.int_status =3".
                            queriesSource.Add(
                                dynamicQuery.Values.Length == 1
                                    ? dbColumn + " =" + dbValue(dynamicQuery.Values.FirstOrDefault())
                                    : dbColumn + " IN (" + string.Join(",", dynamicQuery.Values.Select(dbValue)) +
                                      " ) ");
                            break;
                        case Operator.NotEquals:
                            queriesSource.Add(
                                dynamicQuery.Values.Length == 1
                                    ? dbColumn + " <> " + dbValue(dynamicQuery.Values.FirstOrDefault())
                                    : dbColumn + " NOT IN (" + string.Join(",", dynamicQuery.Values.Select(dbValue)) +
                                      " ) ");
                            break;
                        default:
                            // Only reached for a recognised property, so an unknown property with
                            // an unsupported operator is skipped instead of throwing.
                            throw new ArgumentOutOfRangeException();
                    }
                }
            }

            if (!queriesSource.Any())
            {
                return string.Empty;
            }

            // The leading AND lets the fragment be appended directly after the caller's existing
            // conditions.
            return " AND " + string.Join(" AND ", queriesSource);
        }
    }
}
