// Stand-in for the Hantverksdata sign-in and API hosts as part ZalsaLioExternalSyncHantverksdat calls them (both on this port). Not part of the
// product.
//   POST api/Authentication/authenticateuser {username, password}: the "accounts" record with that pair gives
//   {status: "Success", token, user} (its "user" object); any other pair gives {status: "Failure"}.
//   POST api/Authentication/changecontext {authContext: {companyId, subdivisionId}} with a token given here: a new
//   token scoped to that subdivision.
//   GET api/v1/Orders/basicOrderInfo?updatedAfterDateTime=: the "orders" records updated ("updated") at or after that
//   time and, for a scoped token, in its subdivision ("subdivisionId"), as a bare array.
//   GET Users?companyId=: the "users" records of that company as {results: [...]}.
//   API calls without a token given here get 401.
using System.Text.Json.Nodes;

class Hantverksdata : StandIn
{
    public override string Name => "hantverksdata";
    public override int Port => 13;

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Is("POST", @"(?:.*/)?api/Authentication/authenticateuser"))
        {
            var body = c.JsonBody!;
            var account = Items("accounts").OfType<JsonObject>().FirstOrDefault(a => Text(a["username"]) == Text(body["username"]) && Text(a["password"]) == Text(body["password"]));
            if (account == null) { await c.Json(new { status = "Failure", message = "Wrong user name or password" }); return true; }
            await c.Json(new JsonObject { ["status"] = "Success", ["token"] = Issue(Text(account["username"])!, null), ["user"] = account["user"]?.DeepClone() });
            return true;
        }
        var token = Where("tokens", "access_token", c.Header("Authorization").Replace("Bearer ", "")).FirstOrDefault();
        if (token == null) { await c.Json(new { message = "Unauthorized" }, 401); return true; }
        if (c.Is("POST", @"(?:.*/)?api/Authentication/changecontext"))
        {
            var context = c.JsonBody!["authContext"]!;
            var account = Where("accounts", "username", Text(token["client"])!).First();
            await c.Json(new JsonObject { ["status"] = "Success", ["token"] = Issue(Text(account["username"])!, Text(context["subdivisionId"])), ["user"] = account["user"]?.DeepClone() });
            return true;
        }
        if (c.Is("GET", @"(?:.*/)?api/v1/Orders/basicOrderInfo"))
        {
            string since = c.Q("updatedAfterDateTime"), scope = Text(token["subdivision"]) ?? "";
            var orders = Items("orders").OfType<JsonObject>().Where(o => (since == "" || o["updated"] == null || Query.Matches(o["updated"], "ge", since))
                && (scope == "" || o["subdivisionId"] == null || Text(o["subdivisionId"]) == scope));
            await c.Json(new JsonArray(Query.Copies(orders).ToArray<JsonNode?>()));
            return true;
        }
        if (c.Is("GET", @"(?:.*/)?Users"))
        {
            await c.Json(new JsonObject { ["results"] = new JsonArray(Query.Copies(Where("users", "companyId", c.Q("companyId"))).ToArray<JsonNode?>()) });
            return true;
        }
        return false;
    }

    string Issue(string user, string? subdivision)
    {
        string token = Convert.ToBase64String(Guid.NewGuid().ToByteArray()).TrimEnd('=');
        Add("tokens", new JsonObject { ["client"] = user, ["access_token"] = token, ["subdivision"] = subdivision, ["issued"] = DateTime.Now.ToString("s") }, null!);
        return token;
    }
}
