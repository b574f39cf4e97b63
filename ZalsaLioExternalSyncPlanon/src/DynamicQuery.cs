/*
 * Turns a multi-line filter text into a list of rows, one per non-blank line, and writes them back
 * out as one filter string. Parse is the only way to create an instance, because the constructor
 * is private. Each line is handed to DynamicQueryRow.Parse, so a malformed line makes the whole
 * parse throw. Format joins the rows with " and ", after an optional prefix.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace ZalsaLio.ExternalSync.Planon
{
    public class DynamicQuery
    {
        private readonly List<DynamicQueryRow> Rows = new List<DynamicQueryRow>();

        private DynamicQuery() { }

        public static DynamicQuery Parse(string input)
        {
            var result = new DynamicQuery();

            if (String.IsNullOrEmpty(input))
                return result;

            // Splits on the host's newline sequence, so the line breaks in the input are expected
            // to match the platform the code runs on.
            var sections = Regex.Split(input, Environment.NewLine);
            foreach (var section in sections)
            {
                // Blank and whitespace-only lines are skipped rather than rejected.
                if (!String.IsNullOrWhiteSpace(section.Trim()))
                    result.Add(section);
            }

            return result;
        }
        public void Add(DynamicQueryRow row)
        {
            Rows.Add(row);
        }
        public void Add(string input)
        {
            Add(DynamicQueryRow.Parse(input));
        }

        public string Format(string prefix = null)
        {
            var builder = new StringBuilder();

            if (!String.IsNullOrWhiteSpace(prefix))
                builder.Append(prefix);

            foreach (var row in Rows)
            {
                // With prefix "x eq 1" and two rows, this gives "x eq 1 and row1 and row2". With
                // no prefix, the first row gets no leading " and ". A whitespace-only prefix is
                // dropped entirely.
                if (builder.Length > 0)
                    builder.Append(" and ");

                row.FormatTo(builder);
            }

            return builder.ToString();
        }
    }
}
