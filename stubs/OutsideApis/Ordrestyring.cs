// Stand-in for Ordrestyring's GraphQL API (ZalsaLioExternalSyncOrdrestyring GPS trip export, type 323), not part of the product. The config's
// Parameter1 points at it, Parameter2 is the bearer token. Collections:
//   tokens:     the API tokens it accepts, {"token"}
//   cases:      the cases trips may be linked to, {"id","caseNumber"}
//   gpsEntries: the GPS entries, as createGpsEntries sent them plus id, case{id} and caseNumber
// POST / with {"query","variables"} answers {"data"} or {"errors":[{"message"}]} for the operations the export uses:
//   gpsEntriesPaginated(pagination:{page,limit}, filters:{externalIds:[...], startTime:{from,to}}) { items {...} }
//   createGpsEntries(input: $input)          adds every entry of variables.input, none when a caseId is not a held case
//   updateGpsEntry(input:{gpsId, caseId})    links the entry to the case
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;

class Ordrestyring : StandIn
{
    public override string Name => "ordrestyring";
    public override int Port => 56;

    protected override async Task<bool> Handle(Call c)
    {
        if (!c.Is("POST", "(graphql)?")) return false;
        string auth = c.Header("Authorization");
        if (!auth.StartsWith("Bearer ") || Where("tokens", "token", auth.Substring(7)).Count == 0)
        {
            await c.Json(new { errors = new[] { new { message = "Unauthenticated." } } }, 401);
            return true;
        }
        var body = c.JsonBody!.AsObject();
        string query = Text(body["query"]) ?? "";
        Match m;
        if ((m = Regex.Match(query, @"gpsEntriesPaginated\s*\(\s*pagination:\s*\{\s*page:\s*(\d+),\s*limit:\s*(\d+)\s*\}(.*?)\)\s*\{", RegexOptions.Singleline)).Success)
        {
            int page = int.Parse(m.Groups[1].Value), limit = int.Parse(m.Groups[2].Value);
            string filters = m.Groups[3].Value;
            var ids = Regex.Match(filters, @"externalIds:\s*\[(.*?)\]") is { Success: true } e
                ? Regex.Matches(e.Groups[1].Value, "\"((?:[^\"\\\\]|\\\\.)*)\"").Select(x => x.Groups[1].Value).ToHashSet() : null;
            var time = Regex.Match(filters, @"startTime:\s*\{\s*from:\s*(\d+),\s*to:\s*(\d+)\s*\}");
            var items = Items("gpsEntries").OfType<JsonObject>()
                .Where(x => ids == null || ids.Contains(Text(x["externalId"]) ?? ""))
                .Where(x => !time.Success || (long?)x["startTime"] is long t && t >= long.Parse(time.Groups[1].Value) && t <= long.Parse(time.Groups[2].Value))
                .Skip((page - 1) * limit).Take(limit)
                .Select(x => new JsonObject
                {
                    ["id"] = x["id"]?.DeepClone(), ["caseNumber"] = x["caseNumber"]?.DeepClone(), ["case"] = x["case"]?.DeepClone(),
                    ["tollFee"] = x["tollFee"]?.DeepClone(), ["externalId"] = x["externalId"]?.DeepClone(),
                }).ToArray();
            await c.Json(new JsonObject { ["data"] = new JsonObject { ["gpsEntriesPaginated"] = new JsonObject { ["items"] = new JsonArray(items) } } });
            return true;
        }
        if (Regex.IsMatch(query, @"createGpsEntries\s*\("))
        {
            var input = body["variables"]?["input"] as JsonArray ?? new JsonArray();
            var unknown = input.Select(x => x?["caseId"]).Where(id => id != null && Case(id) == null).Select(Text).ToList();
            if (unknown.Count > 0) return await Errors(c, unknown.Select(id => $"Case {id} does not exist."));
            foreach (var entry in input.OfType<JsonObject>().Select(x => x.DeepClone().AsObject()))
            {
                Link(entry, entry["caseId"]);
                Add("gpsEntries", entry, "id");
            }
            await c.Json(new JsonObject { ["data"] = new JsonObject { ["createGpsEntries"] = true } });
            return true;
        }
        if ((m = Regex.Match(query, @"updateGpsEntry\s*\(\s*input:\s*\{\s*gpsId:\s*(\d+),\s*caseId:\s*(\d+)\s*\}")).Success)
        {
            var entry = Where("gpsEntries", "id", m.Groups[1].Value).FirstOrDefault();
            if (entry == null) return await Errors(c, new[] { $"GPS entry {m.Groups[1].Value} does not exist." });
            if (Case(JsonValue.Create(int.Parse(m.Groups[2].Value))) == null) return await Errors(c, new[] { $"Case {m.Groups[2].Value} does not exist." });
            lock (Lock) { Link(entry, JsonValue.Create(int.Parse(m.Groups[2].Value))); Save("gpsEntries"); }
            await c.Json(new JsonObject { ["data"] = new JsonObject { ["updateGpsEntry"] = new JsonObject { ["id"] = entry["id"]?.DeepClone() } } });
            return true;
        }
        return await Errors(c, new[] { "This operation is not known here." });
    }

    JsonObject? Case(JsonNode? id) => Where("cases", "id", Text(id) ?? "").FirstOrDefault();

    /// <summary>Sets the entry's caseId, case{id} and caseNumber from the held case (all null without one).</summary>
    void Link(JsonObject entry, JsonNode? caseId)
    {
        var held = caseId == null ? null : Case(caseId);
        entry["caseId"] = caseId?.DeepClone();
        entry["case"] = held == null ? null : new JsonObject { ["id"] = held["id"]?.DeepClone() };
        entry["caseNumber"] = held?["caseNumber"]?.DeepClone();
    }

    static async Task<bool> Errors(Call c, IEnumerable<string> messages)
    {
        await c.Json(new { data = (object?)null, errors = messages.Select(message => new { message }) });
        return true;
    }
}
