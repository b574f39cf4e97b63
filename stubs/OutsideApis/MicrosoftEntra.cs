// Stand-in for Microsoft Graph (graph.microsoft.com), the host fixed in ZalsaLioExternalSyncMicrosoftEnt's user import (type 437); no part of the
// product. Its sign-in host is the Entra ID stand-in (EntraId.cs).
// Graph (takes only tokens Entra ID issued): "users" (Graph user objects with "id", in the order the run gave or changed
// them: a later record of the same id is its change, one with "@removed" its removal; "managerId" names its manager);
// "groups" ({id, members: [user ids]}).
//   GET /v1.0/users/delta -> the users as they stand now (not removed), 100 a page, with @odata.nextLink to the next page
//     or, on the last, @odata.deltaLink; a deltaLink (?$deltatoken=n) gives the records added since, removals included
//   GET /v1.0/users?$expand=manager -> [{id, manager: {id}}]; GET /v1.0/groups/{id}/members -> [{id}]
using System.Text.Json.Nodes;

class MicrosoftGraph : StandIn
{
    const int PageSize = 100;
    public override string Name => "graph";
    public override int Port => 40;
    public override string[] Hosts => new[] { "graph.microsoft.com" };

    protected override async Task<bool> Handle(Call c)
    {
        if (EntraId.Current?.Signed(c) != true)
        {
            await c.Json(new { error = new { code = "InvalidAuthenticationToken", message = "Access token is empty or unknown." } }, 401);
            return true;
        }
        if (c.Is("GET", "v1.0/users/delta"))
        {
            var log = Items("users").OfType<JsonObject>().ToList();
            List<JsonObject> records;
            if (int.TryParse(c.Q("$deltatoken"), out var since))
                records = log.Skip(since).GroupBy(u => Text(u["id"])).Select(g => g.Last()).ToList();
            else
                records = Current(log);
            int skip = int.TryParse(c.Q("$skiptoken"), out var s) ? s : 0;
            var page = new JsonObject { ["value"] = new JsonArray(records.Skip(skip).Take(PageSize).Select(u => (JsonNode)Strip(u)).ToArray()) };
            string query = c.Q("$deltatoken") != "" ? "$deltatoken=" + since + "&" : "";
            if (skip + PageSize < records.Count) page["@odata.nextLink"] = $"{Url}/v1.0/users/delta?{query}$skiptoken={skip + PageSize}";
            else page["@odata.deltaLink"] = $"{Url}/v1.0/users/delta?$deltatoken={log.Count}";
            await c.Json(page);
            return true;
        }
        if (c.Is("GET", "v1.0/users"))
        {
            await c.Json(new JsonObject { ["value"] = new JsonArray(Current(Items("users").OfType<JsonObject>().ToList()).Select(u => (JsonNode)new JsonObject
            {
                ["id"] = Text(u["id"]),
                ["manager"] = u["managerId"] == null ? null : new JsonObject { ["id"] = Text(u["managerId"]) },
            }).ToArray()) });
            return true;
        }
        if (c.Is("GET", "v1.0/groups/([^/]+)/members"))
        {
            var group = Where("groups", "id", c[1]).FirstOrDefault();
            if (group == null) { await c.Json(new { error = new { code = "Request_ResourceNotFound", message = $"Resource '{c[1]}' does not exist." } }, 404); return true; }
            await c.Json(new JsonObject { ["value"] = new JsonArray((group["members"] as JsonArray ?? new JsonArray()).Select(m => (JsonNode)new JsonObject { ["id"] = Text(m) }).ToArray()) });
            return true;
        }
        return false;
    }

    static List<JsonObject> Current(List<JsonObject> log) =>
        log.GroupBy(u => Text(u["id"])).Select(g => g.Last()).Where(u => u["@removed"] == null).ToList();

    static JsonObject Strip(JsonObject u)
    {
        var copy = u.DeepClone().AsObject();
        copy.Remove("Id"); copy.Remove("managerId");
        return copy;
    }
}
