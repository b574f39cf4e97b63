// Stand-in for the Biluppgifter vehicle register API (api.biluppgifter.se/api/v1/), read by ZalsaLioExternalSyncBiluppgifter's vehicle import (294).
// None of this is part of the product. It holds "vehicles" (as the API gives one: attributes.regno, basic, status,
// inspection, technical, owner.data {type, attributes {orgnr | pnr, ...}}) and "owners" ({type, attributes}).
//   GET company/orgnr/{n}?limit, person/pnr/{n}?limit: the owner and the vehicles it owns, {"data": {type, attributes,
//   vehicles: {data: [...], meta: {pagination}}}}; an owner the register doesn't hold gets 404.
//   GET vehicle/regno/{plate}[?include=basic|status|owner|inspection|technical]: {"data": {type, attributes, <section>}}
//   (without include, every section but owner); a plate it doesn't hold gets 404. Every call needs a Bearer token.
using System.Text.Json.Nodes;

class Biluppgifter : StandIn
{
    public override string Name => "biluppgifter";
    public override int Port => 21;
    public override string[] Hosts => new[] { "api.biluppgifter.se" };

    protected override async Task<bool> Handle(Call c)
    {
        if (!c.Is("GET", "api/v1/(company/orgnr|person/pnr|vehicle/regno)/([^/]+)")) return false;
        if (!c.Header("Authorization").StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase)) { await c.Json(new { message = "Unauthenticated." }, 401); return true; }
        string kind = c[1], key = c[2];
        var vehicles = Items("vehicles").OfType<JsonObject>().ToList();
        if (kind == "vehicle/regno")
        {
            var vehicle = vehicles.FirstOrDefault(v => string.Equals(Text(v["attributes"]?["regno"]), key, StringComparison.OrdinalIgnoreCase));
            if (vehicle == null) { await c.Json(new { message = "Vehicle not found." }, 404); return true; }
            var data = new JsonObject { ["type"] = "vehicle", ["attributes"] = vehicle["attributes"]?.DeepClone() };
            var include = c.Q("include");
            foreach (var section in new[] { "basic", "status", "inspection", "technical", "owner" })
                if (include == section || include == "" && section != "owner")
                    data[section] = vehicle[section]?.DeepClone();
            await c.Json(new JsonObject { ["data"] = data });
            return true;
        }
        string idField = kind == "company/orgnr" ? "orgnr" : "pnr";
        bool Owns(JsonNode? owner) => Text(owner?["attributes"]?[idField]) == key;
        var owner = Items("owners").OfType<JsonObject>().FirstOrDefault(o => Owns(o));
        var owned = vehicles.Where(v => Owns(v["owner"]?["data"])).ToList();
        if (owner == null && owned.Count == 0) { await c.Json(new { message = "Owner not found." }, 404); return true; }
        int limit = int.TryParse(c.Q("limit"), out var l) ? l : 10;
        var list = new JsonArray(owned.Take(limit).Select(v =>
        {
            var copy = v.DeepClone().AsObject();
            copy.Remove("owner");
            return (JsonNode)copy;
        }).ToArray());
        await c.Json(new JsonObject
        {
            ["data"] = new JsonObject
            {
                ["type"] = owner?["type"]?.DeepClone() ?? (idField == "orgnr" ? "company" : "person"),
                ["attributes"] = owner?["attributes"]?.DeepClone() ?? owned[0]["owner"]!["data"]!["attributes"]!.DeepClone(),
                ["vehicles"] = new JsonObject
                {
                    ["data"] = list,
                    ["meta"] = new JsonObject { ["pagination"] = new JsonObject { ["total"] = owned.Count, ["count"] = list.Count, ["per_page"] = limit, ["current_page"] = 1, ["total_pages"] = (owned.Count + limit - 1) / Math.Max(limit, 1) } }
                }
            }
        });
        return true;
    }
}
