// Stand-in for an IFS Cloud tenant: its OpenID sign-in realm (Parameter1) and its OData main API (Parameter4), read by
// ZalsaLioExternalSyncIfs's customer import (500). None of this is part of the product. It holds "clients" (client_id, client_secret),
// "tokens" (issued) and one collection per entity set: "CustomerInfoSet" (CustomerId, Name, AssociationNo, Country,
// CustomerCategory, ...) and "QuickReport_<id>" for a quick report (C1_CUSTOMER_ID, C2_LAST_MODIFIED_TIME_).
//   POST .../protocol/openid-connect/token (form client_credentials): a token for a client it holds (401 otherwise).
//   GET .../<Service>.svc/<EntitySet>[()]?$filter&$select&$skip: the set's records passing the filter (OData.cs),
//   with the selected fields, 10 a page, and "@odata.nextLink" to the next page while more remain. Needs a Bearer
//   token it issued (401 otherwise); a set it doesn't hold gets 404.
using System.Text.Json.Nodes;

class Ifs : StandIn
{
    public override string Name => "ifs";
    public override int Port => 27;
    const int PageSize = 10;

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Is("POST", "(.*/)?protocol/openid-connect/token"))
        {
            var form = c.Form;
            var client = Where("clients", "client_id", form.GetValueOrDefault("client_id", "")).FirstOrDefault();
            if (form.GetValueOrDefault("grant_type") != "client_credentials" || client == null || Text(client["client_secret"]) != form.GetValueOrDefault("client_secret"))
            { await c.Json(new { error = "unauthorized_client" }, 401); return true; }
            await Token(c, form["client_id"]);
            return true;
        }
        if (!c.Is("GET", @"(.*/)?\w+\.svc/(\w+)(\(\))?")) return false;
        var bearer = c.Header("Authorization");
        if (!bearer.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) || Where("tokens", "access_token", bearer[7..]).Count == 0) { await c.Json(new { error = "invalid_token" }, 401); return true; }
        string set = c[2];
        if (!File.Exists(Path.Combine(Folder, set + ".json")) && Items(set).Count == 0) { await c.Json(new { error = new { message = "Resource not found for the segment '" + set + "'" } }, 404); return true; }
        var rows = OData.Filter(Items(set).OfType<JsonObject>().ToList(), c.Q("$filter")).ToList();
        int skip = int.TryParse(c.Q("$skip"), out var s) ? s : 0;
        var select = c.Q("$select").Split(',', StringSplitOptions.RemoveEmptyEntries);
        var page = rows.Skip(skip).Take(PageSize).Select(r =>
        {
            var row = new JsonObject();
            foreach (var (key, value) in r) if (select.Length == 0 || select.Contains(key)) row[key] = value?.DeepClone();
            return (JsonNode)row;
        }).ToArray();
        var result = new JsonObject { ["@odata.context"] = set, ["value"] = new JsonArray(page) };
        if (skip + PageSize < rows.Count)
        {
            var query = System.Web.HttpUtility.ParseQueryString(c.Ctx.Request.QueryString.Value ?? "");
            query["$skip"] = (skip + PageSize).ToString();
            result["@odata.nextLink"] = Url + c.Ctx.Request.Path.Value + "?" + query;
        }
        await c.Json(result);
        return true;
    }
}
