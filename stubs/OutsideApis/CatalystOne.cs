// Stand-in for the CatalystOne HR REST API that ZalsaLioExternalSyncCatalystOne's employee import (type 304) calls; no part of the product.
// Data: "clients" ({client_id, client_secret}, the API clients it takes); "users" (CatalystOne USER records as the export
// gives them: @LAST_MODIFIED, STANDARD_FIELDS, CUSTOM_FIELDS). Tokens it issues go to "tokens", bulk imports to "imports".
//   GET  /api/v2/oauth2/token (headers client_id, client_secret, grant_type) -> {response: {code, responseMessage: token}}
//   GET  /api/v2/export?access_token= -> {USERS: {USER: [...]}}
//   POST /api/v2/bulkImport?access_token= {USERS: {USER: [...]}} -> sets each sent custom field on the stored user with the
//     same STANDARD_FIELDS.UNIQUE_IMPORT_ID (or else USERNAME), stamps @LAST_MODIFIED, answers the users as stored
//   An unknown client or token: 401 {response: {code: "401", ...}}
using System.Text.Json.Nodes;

class CatalystOne : StandIn
{
    public override string Name => "catalystone";
    public override int Port => 41;

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Is("GET", "api/v2/oauth2/token"))
        {
            var client = Where("clients", "client_id", c.Header("client_id")).FirstOrDefault();
            if (client == null || Text(client["client_secret"]) != c.Header("client_secret")) return await Refuse(c, "Invalid client credentials");
            var token = Guid.NewGuid().ToString("N");
            Add("tokens", new JsonObject { ["client"] = c.Header("client_id"), ["access_token"] = token, ["issued"] = DateTime.Now.ToString("s") }, null!);
            await c.Json(new { response = new { code = "200", responseMessage = new { access_token = token, expires_in = 3600, refresh_token = token, refresh_token_expires_in = 86400 } } });
            return true;
        }
        if (!c.Path.StartsWith("api/v2/")) return false;
        if (Where("tokens", "access_token", c.Q("access_token")).Count == 0) return await Refuse(c, "Invalid access token");
        if (c.Is("GET", "api/v2/export"))
        {
            await c.Json(new JsonObject { ["USERS"] = new JsonObject { ["USER"] = new JsonArray(Items("users").Select(u => u!.DeepClone()).ToArray()) } });
            return true;
        }
        if (c.Is("POST", "api/v2/bulkImport"))
        {
            Add("imports", new JsonObject { ["time"] = DateTime.Now.ToString("s"), ["body"] = c.JsonBody?.DeepClone() }, null!);
            var stored = new JsonArray();
            lock (Lock)
            {
                foreach (var sent in (c.JsonBody?["USERS"]?["USER"] as JsonArray ?? new JsonArray()).OfType<JsonObject>())
                {
                    var user = Items("users").OfType<JsonObject>().FirstOrDefault(u => Key(u) != null && Key(u) == Key(sent));
                    if (user == null) continue;
                    var fields = (user["CUSTOM_FIELDS"] ??= new JsonObject())["FIELD"] as JsonArray ?? (JsonArray)(user["CUSTOM_FIELDS"]!["FIELD"] = new JsonArray());
                    foreach (var field in (sent["CUSTOM_FIELDS"]?["FIELD"] as JsonArray ?? new JsonArray()).OfType<JsonObject>())
                    {
                        var old = fields.OfType<JsonObject>().FirstOrDefault(f => Text(f["@FIELD_ID"]) == Text(field["@FIELD_ID"]) && Text(f["NAME"]) == Text(field["NAME"]));
                        if (old != null) fields.Remove(old);
                        fields.Add(field.DeepClone());
                    }
                    user["@LAST_MODIFIED"] = DateTime.UtcNow.ToString("s");
                    stored.Add(user.DeepClone());
                }
                Save("users");
            }
            await c.Json(new JsonObject { ["USERS"] = new JsonObject { ["USER"] = stored } });
            return true;
        }
        return false;
    }

    static string? Key(JsonObject u) => Text(u["STANDARD_FIELDS"]?["UNIQUE_IMPORT_ID"]?["value"]) ?? Text(u["STANDARD_FIELDS"]?["USERNAME"]?["value"]);

    static async Task<bool> Refuse(Call c, string message)
    {
        await c.Json(new { response = new { code = "401", responseMessage = message } }, 401);
        return true;
    }
}
