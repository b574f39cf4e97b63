// Stand-ins for Microsoft Entra ID sign-in (login.microsoftonline.com) and Microsoft Graph (graph.microsoft.com), the
// hosts fixed in 050's user import (type 437); no part of the product.
// Entra ID: "apps" ({tenant, client_id, client_secret}, the registered applications); the tokens it issues go to "tokens".
//   POST /{tenant}/oauth2/v2.0/token (client_credentials) -> {access_token, token_type, expires_in}; 401 for an unknown client
// Graph (takes only tokens Entra ID issued): "users" (Graph user objects with "id", in the order the run gave or changed
// them: a later record of the same id is its change, one with "@removed" its removal; "managerId" names its manager);
// "groups" ({id, members: [user ids]}).
//   GET /v1.0/users/delta -> the users as they stand now (not removed), 100 a page, with @odata.nextLink to the next page
//     or, on the last, @odata.deltaLink; a deltaLink (?$deltatoken=n) gives the records added since, removals included
//   GET /v1.0/users?$expand=manager -> [{id, manager: {id}}]; GET /v1.0/groups/{id}/members -> [{id}]
using System.Text.Json.Nodes;

class EntraId : StandIn
{
    public static EntraId? Current;
    public EntraId() => Current = this;
    public override string Name => "entraid";
    public override int Port => 39;
    public override string[] Hosts => new[] { "login.microsoftonline.com" };

    protected override async Task<bool> Handle(Call c)
    {
        if (!c.Is("POST", "([^/]+)/oauth2/v2.0/token")) return false;
        var form = c.Form;
        var app = Where("apps", "client_id", form.GetValueOrDefault("client_id") ?? "").FirstOrDefault(a => Text(a["tenant"]) == c[1]);
        if (app == null || Text(app["client_secret"]) != form.GetValueOrDefault("client_secret"))
        {
            await c.Json(new { error = "invalid_client", error_description = "AADSTS7000215: Invalid client secret provided, or the application was not found in the directory." }, 401);
            return true;
        }
        await Token(c, form["client_id"]);
        return true;
    }

    public bool Issued(string authorization) =>
        authorization.StartsWith("Bearer ") && Where("tokens", "access_token", authorization.Substring(7)).Count > 0;
}

class MicrosoftGraph : StandIn
{
    const int PageSize = 100;
    public override string Name => "graph";
    public override int Port => 40;
    public override string[] Hosts => new[] { "graph.microsoft.com" };

    protected override async Task<bool> Handle(Call c)
    {
        if (EntraId.Current?.Issued(c.Header("Authorization")) != true)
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
