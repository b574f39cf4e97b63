// Helpers that stand-ins share to answer list calls from their collections: comparing a stored field with a value
// from the query, the OData $filter subset the code sends, paging, and merging an update into a stored item.
// Nothing here holds or makes up data.
using System.Globalization;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;

static class Query
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

    static bool Date(string? s, out DateTimeOffset d) =>
        DateTimeOffset.TryParse(s, Inv, DateTimeStyles.AssumeUniversal, out d) && Regex.IsMatch(s!, @"\d[-/.]\d|\d{4}-\d");

    /// <summary>Orders a stored value against a query value: as numbers, as dates, as booleans, else as text (case
    /// ignored). Null when the field is absent.</summary>
    public static int? Compare(JsonNode? field, string value)
    {
        if (field == null) return null;
        string? text = StandIn.Text(field);
        if (field is JsonValue v && v.TryGetValue<bool>(out var b))
            return b.CompareTo(value is "1" || value.Equals("true", StringComparison.OrdinalIgnoreCase));
        if (decimal.TryParse(text, NumberStyles.Float, Inv, out var x) && decimal.TryParse(value, NumberStyles.Float, Inv, out var y))
            return x.CompareTo(y);
        if (Date(text, out var dx) && Date(value, out var dy)) return dx.CompareTo(dy);
        return string.Compare(text, value, StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>eq, ne, gt, ge, lt, le (also =, &lt;&gt;, &gt;, &gt;=, &lt;, &lt;=) of a stored field against a value.</summary>
    public static bool Matches(JsonNode? field, string op, string value)
    {
        var c = Compare(field, value);
        return op.ToLowerInvariant() switch
        {
            "eq" or "=" => c == 0,
            "ne" or "<>" => c != 0,
            "gt" or ">" => c > 0,
            "ge" or ">=" => c >= 0,
            "lt" or "<" => c < 0,
            "le" or "<=" => c <= 0,
            _ => throw new ArgumentException("operator " + op),
        };
    }

    /// <summary>Items of one page (pages count from 1).</summary>
    public static List<JsonObject> Page(IEnumerable<JsonObject> items, int page, int size) =>
        items.Skip(Math.Max(page - 1, 0) * size).Take(size).ToList();

    /// <summary>Copies each field of changes onto the stored item (a deep copy).</summary>
    public static JsonObject Merge(JsonObject item, JsonObject changes)
    {
        foreach (var (k, v) in changes.ToList()) item[k] = v?.DeepClone();
        return item;
    }

    /// <summary>The items' deep copies, so an answer can be changed without touching the collection.</summary>
    public static List<JsonObject> Copies(IEnumerable<JsonObject> items) => items.Select(i => i.DeepClone().AsObject()).ToList();

    /// <summary>
    /// An OData $filter as a predicate: comparisons (eq ne gt ge lt le) of a field with a quoted text, a number, true,
    /// false, null, a guid or a date; "field in (...)"; startswith(field, 'x'), contains(field, 'x'); parentheses; and,
    /// or, not. An empty filter passes everything.
    /// </summary>
    public static Func<JsonObject, bool> OData(string? filter)
    {
        if (string.IsNullOrWhiteSpace(filter)) return _ => true;
        var tokens = Regex.Matches(filter, @"'(?:[^']|'')*'|\(|\)|,|[^\s(),']+").Select(m => m.Value).ToList();
        int i = 0;
        string Peek() => i < tokens.Count ? tokens[i] : "";
        string Next() => tokens[i++];
        string Literal(string t) => t.StartsWith("'") ? t[1..^1].Replace("''", "'") : t;
        Func<JsonObject, bool> Or()
        {
            var left = And();
            while (Peek().Equals("or", StringComparison.OrdinalIgnoreCase)) { Next(); var l = left; var r = And(); left = o => l(o) || r(o); }
            return left;
        }
        Func<JsonObject, bool> And()
        {
            var left = Unary();
            while (Peek().Equals("and", StringComparison.OrdinalIgnoreCase)) { Next(); var l = left; var r = Unary(); left = o => l(o) && r(o); }
            return left;
        }
        Func<JsonObject, bool> Unary()
        {
            if (Peek().Equals("not", StringComparison.OrdinalIgnoreCase)) { Next(); var inner = Unary(); return o => !inner(o); }
            if (Peek() == "(")
            {
                Next();
                if (Peek() == ")") { Next(); return _ => false; }
                var inner = Or();
                Next();
                return inner;
            }
            string name = Next();
            if (name is "startswith" or "contains" or "endswith")
            {
                Next(); string field = Next(); Next(); string value = Literal(Next()); Next();
                return o => StandIn.Text(o[field]) is string s && (name == "startswith" ? s.StartsWith(value, StringComparison.OrdinalIgnoreCase)
                    : name == "endswith" ? s.EndsWith(value, StringComparison.OrdinalIgnoreCase) : s.Contains(value, StringComparison.OrdinalIgnoreCase));
            }
            string op = Next();
            if (op.Equals("in", StringComparison.OrdinalIgnoreCase))
            {
                Next();
                var values = new List<string>();
                while (Peek() != ")") { var t = Next(); if (t != ",") values.Add(Literal(t)); }
                Next();
                return o => values.Any(v => Compare(o[name], v) == 0);
            }
            string raw = Next();
            if (raw == "null") return o => op == "eq" ? o[name] == null : o[name] != null;
            string lit = Literal(raw);
            return o => o[name] != null && Matches(o[name], op, lit);
        }
        return Or();
    }
}
