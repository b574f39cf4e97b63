// Stand-in for the Zendesk API (base URL = Parameter1), called by ZalsaLioExternalSyncZendesk's project export (299). None of this is part of
// the product. It holds "tokens" (access_token, refresh_token: the ones the run gave the program's external_sync_token
// row, and those it issued), "organizations" and "users".
//   POST oauth/tokens?grant_type=refresh_token&refresh_token=R: a new token pair for a refresh token it holds (401
//   otherwise), {access_token, refresh_token, token_type, scope, refresh_token_expires_in}.
//   POST api/v2/organizations/create_or_update.json {"organization": {name, external_id, ...}}: updates the organization
//   with that external_id or creates one (a new id); a blank name, or a name another organization has, gets 422.
//   GET api/v2/users.json: the users. The api/v2 calls need a Bearer access token it issued or holds (401 otherwise).
using System.Text.Json.Nodes;

class Zendesk : StandIn
{
    public override string Name => "zendesk";
    public override int Port => 25;

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Is("POST", "oauth/tokens"))
        {
            var old = Where("tokens", "refresh_token", c.Q("refresh_token")).FirstOrDefault();
            if (c.Q("grant_type") != "refresh_token" || c.Q("refresh_token") == "" || old == null) { await c.Json(new { error = "invalid_grant" }, 401); return true; }
            var token = Add("tokens", new JsonObject
            {
                ["access_token"] = Guid.NewGuid().ToString("N"), ["refresh_token"] = Guid.NewGuid().ToString("N"), ["token_type"] = "bearer",
                ["scope"] = old["scope"]?.DeepClone() ?? "read write", ["refresh_token_expires_in"] = 2592000, ["client_id"] = c.JsonBody?["client_id"]?.DeepClone(),
            }, null!);
            await c.Json(token);
            return true;
        }
        if (!c.Path.StartsWith("api/v2/")) return false;
        var bearer = c.Header("Authorization");
        if (!bearer.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) || Where("tokens", "access_token", bearer[7..]).Count == 0) { await c.Json(new { error = "Couldn't authenticate you" }, 401); return true; }
        if (c.Is("GET", @"api/v2/users\.json")) { await c.Json(new JsonObject { ["users"] = Items("users").DeepClone() }); return true; }
        if (!c.Is("POST", @"api/v2/organizations/create_or_update\.json")) return false;
        var org = c.JsonBody?["organization"]?.AsObject();
        string name = Text(org?["name"]) ?? "", externalId = Text(org?["external_id"]) ?? "";
        if (org == null || name.Trim() == "") { await c.Json(new { error = "RecordInvalid", details = new { name = new[] { new { description = "Name: cannot be blank" } } } }, 422); return true; }
        var existing = externalId == "" ? null : Where("organizations", "external_id", externalId).FirstOrDefault();
        if (Where("organizations", "name", name).Any(o => o != existing)) { await c.Json(new { error = "RecordInvalid", details = new { name = new[] { new { description = "Name: " + name + " has already been taken" } } } }, 422); return true; }
        bool created = existing == null;
        lock (Lock)
        {
            if (created) existing = Add("organizations", new JsonObject { ["created_at"] = DateTime.UtcNow.ToString("s") + "Z" }, "id");
            foreach (var (key, value) in org) existing[key] = value?.DeepClone();
            existing["updated_at"] = DateTime.UtcNow.ToString("s") + "Z";
            Save("organizations");
        }
        await c.Json(new JsonObject { ["organization"] = existing.DeepClone() }, created ? 201 : 200);
        return true;
    }
}
