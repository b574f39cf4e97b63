// Stand-in for the portal admin API and its sign-in, which ZalsaLioBackgroundWorkersExportE's PortalAdminApiClient calls (hosts fixed in
// PortalAdminApiClient.cs). Sign-in issues a token (kept in "tokens"); every other call needs it as Bearer. It keeps
// "subdivisions" (subdivisionId, companyId, subdivisionName, externalCompanyNumber, endpointId, fiscalId) and "users"
// (userDbId, userId, userName, phoneNumber, active, companies, subdivisions) as the program creates, joins, updates
// and removes them; a run may hand it users the portal already holds.
using System.Text.Json.Nodes;

class PortalAdmin : StandIn
{
    public override string Name => "portaladmin";
    public override int Port => 66;
    public override string[] Hosts => new[] { "admin.portal.example", "auth.portal.example" };

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Is("POST", "api/Authentication/authenticateuser"))
        {
            string token = Guid.NewGuid().ToString("N");
            Add("tokens", new JsonObject { ["username"] = Text(c.JsonBody?["username"]), ["token"] = token }, null!);
            await c.Json(new { status = "ok", token });
            return true;
        }
        var bearer = c.Header("Authorization");
        if (!bearer.StartsWith("Bearer ") || !Where("tokens", "token", bearer[7..]).Any())
        {
            if (!c.Path.StartsWith("api/", StringComparison.OrdinalIgnoreCase)) return false;
            await c.Json(new { error = "not signed in" }, 401);
            return true;
        }
        var body = c.JsonBody as JsonObject;
        JsonObject? User(string field, string value) => Where("users", field, value).FirstOrDefault();
        JsonArray List(JsonObject o, string name) => o[name] as JsonArray ?? (JsonArray)(o[name] = new JsonArray())!;
        if (c.Is("GET", "api/Companies/(\\d+)/querysubdivisions"))
        {
            var number = c.Q("Filter").Replace("externalCompanyNumber=", "");
            await c.Json(new JsonObject { ["data"] = new JsonArray(Where("subdivisions", "companyId", c[1]).Where(s => Text(s["externalCompanyNumber"]) == number).Select(s => (JsonNode)s.DeepClone()).ToArray()) });
        }
        else if (c.Is("GET", "api/Companies/(\\d+)/querysubdivisions/(\\d+)"))
        {
            var user = User("userDbId", c[2]);
            var ids = user == null ? new List<string?>() : List(user, "subdivisions").Select(s => Text(s?["subdivisionId"])).ToList();
            await c.Json(new JsonObject { ["data"] = new JsonArray(Where("subdivisions", "companyId", c[1]).Where(s => ids.Contains(Text(s["subdivisionId"]))).Select(s => (JsonNode)s.DeepClone()).ToArray()) });
        }
        else if (c.Is("POST", "api/Companies/(\\d+)/subdivision"))
        {
            var item = (body?["data"] as JsonObject ?? new JsonObject()).DeepClone().AsObject();
            item["companyId"] = int.Parse(c[1]);
            item["userCount"] = 0;
            await c.Json(Add("subdivisions", item, "subdivisionId")["subdivisionId"]);
        }
        else if (c.Is("DELETE", "api/Companies/(\\d+)/subdivision/(\\d+)"))
        {
            lock (Lock) { foreach (var s in Where("subdivisions", "subdivisionId", c[2])) Items("subdivisions").Remove(s); Save("subdivisions"); }
            await c.Text("");
        }
        else if (c.Is("GET", "api/Users/([^/]+)/exists")) await c.Json(User("userId", c[1]) != null);
        else if (c.Is("GET", "api/Users/queryall"))
        {
            var user = User("userId", c.Q("Filter").Replace("Userid=", ""));
            await c.Json(new JsonObject { ["data"] = new JsonArray(user == null ? Array.Empty<JsonNode>() : new JsonNode[] { user.DeepClone() }) });
        }
        else if (c.Is("GET", "api/Users/(\\d+)"))
        {
            var user = User("userDbId", c[1]);
            if (user == null) await c.Json(new { error = "no such user" }, 404); else await c.Json(user);
        }
        else if (c.Is("POST", "api/Users"))
        {
            var item = (body?["data"] as JsonObject ?? new JsonObject()).DeepClone().AsObject();
            item["companies"] = new JsonArray(item["companyId"]?.DeepClone());
            await c.Json(Add("users", item, "userDbId")["userDbId"]);
        }
        else if (c.Is("PUT", "api/Users/(\\d+)"))
        {
            var user = User("userDbId", c[1]);
            if (user == null) { await c.Json(new { error = "no such user" }, 404); return true; }
            lock (Lock) { foreach (var f in (body?["data"] as JsonObject ?? new JsonObject()).ToList()) user[f.Key] = f.Value?.DeepClone(); Save("users"); }
            await c.Text("");
        }
        else if (c.Is("POST", "api/Users/(addorupdatecompany|addorupdatesubdivision|removecompany)"))
        {
            var user = body?["userId"] != null ? User("userId", Text(body["userId"])!) : User("userDbId", Text(body?["userDbId"]) ?? "");
            if (user == null) { await c.Json(new { error = "no such user" }, 404); return true; }
            lock (Lock)
            {
                var companies = List(user, "companies");
                var company = Text(body!["companyId"]);
                if (c[1] == "removecompany")
                {
                    foreach (var x in companies.Where(x => Text(x) == company).ToList()) companies.Remove(x);
                    var subdivisions = List(user, "subdivisions");
                    foreach (var x in subdivisions.Where(x => Text(x?["companyId"]) == company).ToList()) subdivisions.Remove(x);
                }
                else
                {
                    if (!companies.Any(x => Text(x) == company)) companies.Add(body["companyId"]!.DeepClone());
                    if (c[1] == "addorupdatesubdivision")
                    {
                        var definition = body["subdivisionDefinition"]!.DeepClone().AsObject();
                        definition["companyId"] = body["companyId"]!.DeepClone();
                        definition["endpointId"] = body["endpointId"]?.DeepClone();
                        definition["externalCompanyUser"] = body["externalCompanyUser"]?.DeepClone();
                        var subdivisions = List(user, "subdivisions");
                        foreach (var x in subdivisions.Where(x => Text(x?["companyId"]) == company).ToList()) subdivisions.Remove(x);
                        subdivisions.Add(definition);
                    }
                }
                Save("users");
            }
            await c.Text("");
        }
        else return false;
        return true;
    }
}
