// Stand-in for the Upsales CRM REST API that ZalsaLioExternalSyncUpsales's imports (types 208, 210, 211, 216) call; no part of the product.
// Data: "keys" ({token}, the API tokens it takes in ?token=); "products", "orders", "accounts" (Upsales' JSON records);
// "files" ({id, entity, entityId, filename, mimetype, content (base64)}).
//   GET {products|orders|accounts|files}/?token=..&field=value -> {data, metadata: {total, limit, offset}}: the records
//     whose field (a dotted path, "stage.id") equals the value, or compares as "gte:", "gt:", "lte:", "lt:" asks; q={"a","c":"eq","v"}
//     filters the same way; offset and limit (default 1000) page. 401 for an unknown token.
//   GET resources/download/internal/{id}?token=.. -> the file's bytes
using System.Text.Json;
using System.Text.Json.Nodes;

class Upsales : StandIn
{
    public override string Name => "upsales";
    public override int Port => 38;

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Method != "GET") return false;
        if (Where("keys", "token", c.Q("token")).Count == 0)
        {
            await c.Json(new { error = "Invalid token" }, 401);
            return true;
        }
        if (c.Is("GET", "(products|orders|accounts|files)"))
        {
            var filters = c.Ctx.Request.Query.Where(q => !new[] { "token", "offset", "limit", "q", "sort" }.Contains(q.Key))
                .Select(q => (field: q.Key, value: q.Value.ToString())).ToList();
            foreach (var q in c.Ctx.Request.Query["q"])
            {
                var node = JsonNode.Parse(q ?? "{}")!;
                filters.Add((Text(node["a"])!, Text(node["c"]) == "eq" ? Text(node["v"])! : Text(node["c"]) + ":" + Text(node["v"])));
            }
            var matching = Items(c[1]).OfType<JsonObject>().Where(i => filters.All(f => Matches(Field(i, f.field), f.value))).ToList();
            int offset = int.TryParse(c.Q("offset"), out var o) ? o : 0, limit = int.TryParse(c.Q("limit"), out var l) ? l : 1000;
            await c.Json(new JsonObject
            {
                ["data"] = new JsonArray(matching.Skip(offset).Take(limit).Select(i => (JsonNode)i.DeepClone()).ToArray()),
                ["metadata"] = new JsonObject { ["total"] = matching.Count, ["limit"] = limit, ["offset"] = offset },
            });
            return true;
        }
        if (c.Is("GET", @"resources/download/internal/(\d+)"))
        {
            var file = Where("files", "id", c[1]).FirstOrDefault();
            if (file == null) return false;
            c.Ctx.Response.ContentType = Text(file["mimetype"]) ?? "application/octet-stream";
            await c.Ctx.Response.Body.WriteAsync(Convert.FromBase64String(Text(file["content"]) ?? ""));
            return true;
        }
        return false;
    }

    static string? Field(JsonObject item, string path)
    {
        JsonNode? node = item;
        foreach (var part in path.Split('.')) node = node is JsonObject o ? o.FirstOrDefault(p => string.Equals(p.Key, part, StringComparison.OrdinalIgnoreCase)).Value : null;
        return Text(node);
    }

    static bool Matches(string? value, string filter)
    {
        var op = filter.Split(':', 2);
        if (op.Length == 2 && op[0] is "gte" or "gt" or "lte" or "lt")
        {
            if (value == null) return false;
            int cmp = DateTime.TryParse(value, out var a) && DateTime.TryParse(op[1], out var b) ? a.CompareTo(b)
                : decimal.TryParse(value, out var x) && decimal.TryParse(op[1], out var y) ? x.CompareTo(y) : string.CompareOrdinal(value, op[1]);
            return op[0] switch { "gte" => cmp >= 0, "gt" => cmp > 0, "lte" => cmp <= 0, _ => cmp < 0 };
        }
        return string.Equals(value, filter, StringComparison.OrdinalIgnoreCase);
    }
}
