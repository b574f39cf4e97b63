// OData query options over a stand-in's collection, as the NAV (Atom) and IFS (JSON) stand-ins read them. None of this
// is part of the product. $filter takes "Field op value" terms joined by and/or (and binds first); op is eq, ne, gt,
// ge, lt or le; a value is 'text' (quotes doubled inside), DateTime'...', a number or a bare ISO time. Two values that
// both read as times compare as times, two numbers as numbers, anything else as text (case-insensitive).
using System.Globalization;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;

static class OData
{
    public static IEnumerable<JsonObject> Filter(IEnumerable<JsonObject> items, string? filter)
    {
        if (string.IsNullOrWhiteSpace(filter)) return items;
        var tokens = Regex.Matches(filter, @"DateTime'[^']*'|'(?:[^']|'')*'|[^\s]+").Select(m => m.Value).ToList();
        var any = new List<List<(string field, string op, string value)>> { new() };
        for (int i = 0; i + 2 < tokens.Count; i += 4)
        {
            any[^1].Add((tokens[i], tokens[i + 1].ToLowerInvariant(), tokens[i + 2]));
            if (i + 3 < tokens.Count && tokens[i + 3].Equals("or", StringComparison.OrdinalIgnoreCase)) any.Add(new());
        }
        return items.Where(item => any.Any(all => all.All(t => Test(StandIn.Text(item[t.field]), t.op, Literal(t.value)))));
    }

    static string Literal(string v) =>
        v.StartsWith("DateTime'", StringComparison.OrdinalIgnoreCase) ? v[9..^1] : v.StartsWith('\'') ? v[1..^1].Replace("''", "'") : v;

    static bool Test(string? a, string op, string b)
    {
        int c;
        if (a == null) c = -1;
        else if (DateTime.TryParse(a, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out var da)
              && DateTime.TryParse(b, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out var db)
              && !decimal.TryParse(a, NumberStyles.Number, CultureInfo.InvariantCulture, out _)) c = da.CompareTo(db);
        else if (decimal.TryParse(a, NumberStyles.Number, CultureInfo.InvariantCulture, out var na) && decimal.TryParse(b, NumberStyles.Number, CultureInfo.InvariantCulture, out var nb)) c = na.CompareTo(nb);
        else c = string.Compare(a, b, StringComparison.OrdinalIgnoreCase);
        return op switch { "eq" => a != null && c == 0, "ne" => c != 0, "gt" => a != null && c > 0, "ge" => a != null && c >= 0, "lt" => a != null && c < 0, "le" => a != null && c <= 0, _ => throw new Exception("unknown operator " + op) };
    }

    /// <summary>$skip and $top of a query (either may be absent).</summary>
    public static List<JsonObject> Page(IEnumerable<JsonObject> items, Call c) =>
        items.Skip(int.TryParse(c.Q("$skip"), out var s) ? s : 0).Take(int.TryParse(c.Q("$top"), out var t) ? t : int.MaxValue).ToList();
}
