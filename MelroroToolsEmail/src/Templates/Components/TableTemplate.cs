/*
 * Writes a Table as a bordered HTML table and as tab-separated plain text. A null Header or Rows
 * is treated as absent in both forms.
 */
using System.Linq;
using System.Net;
using Melroro.Tools.Email.Models;

namespace Melroro.Tools.Email.Templates.Components
{
    /// <summary>A table; cell values are plain text and are HTML-encoded.</summary>
    public class TableTemplate : ITemplate
    {
        private readonly Table _table;

        public TableTemplate(Table table)
        {
            _table = table;
        }

        public string Html()
        {
            // Each cell is HTML-encoded, so "A<B" becomes "A&lt;B".
            string Row(string tag, string[] cells) =>
                "<tr>" + string.Concat(cells.Select(c => $"<{tag} style=\"border:1px solid #ccc;padding:4px;text-align:left\">{WebUtility.HtmlEncode(c)}</{tag}>")) + "</tr>";
            // Without a header no thead is written, but tbody is always written, even when empty.
            var head = _table.Header != null ? "<thead>" + Row("th", _table.Header) + "</thead>" : "";
            var body = string.Concat((_table.Rows ?? Enumerable.Empty<string[]>()).Select(r => Row("td", r)));
            return $"<table style=\"border-collapse:collapse\">{head}<tbody>{body}</tbody></table>";
        }

        public string Text()
        {
            // A header, when present, comes first as an ordinary line. Cells are joined by tabs
            // and rows by newlines, without encoding, e.g. header {"Kund","Produkt"} and row
            // {"A<B","X"} give "Kund\tProdukt\nA<B\tX".
            var rows = _table.Header != null ? new[] { _table.Header }.Concat(_table.Rows ?? Enumerable.Empty<string[]>()) : _table.Rows ?? Enumerable.Empty<string[]>();
            return string.Join("\n", rows.Select(r => string.Join("\t", r)));
        }
    }
}
