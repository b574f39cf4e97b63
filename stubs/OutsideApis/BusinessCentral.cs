// Stand-in for a Business Central company API (OData v4, the product's custom entity sets) as part ZalsaLioExternalSyncBusinessCent calls it under
// the config's Parameter1 (and Parameter9). Not part of the product.
//   Basic auth (when "users" holds records, a username/password pair found there) or a bearer token that the Entra
//   ID stand-in (EntraId.cs) issued; 401 otherwise.
//   GET {set}: the collection of that name (chartOfAccounts, dimensions, currencies, customers, items, ...), filtered
//   by $filter (Query.OData), 100 a page with @odata.nextLink, as {value: [...]}. GET {set}({guid}): the record whose
//   id (or guid_id, systemId) is that guid. GET {set}({guid})/pdfDocument: a read link when "documents" holds
//   {key: guid, base64}; GET the link: those bytes.
//   POST {set}: keeps the record, gives it an id (guid, also guid_id) when it has none (a customer also the next
//   str_no), stamps systemModifiedAt, answers it (201); PATCH {set}({guid}): updates it. projectsImport and
//   customersImport write the projects and customers collections, as the read pages list what they write. POST attachments also answers an edit link; PATCH the link stores the bytes' size.
using System.Text;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;

class BusinessCentral : StandIn
{
    public override string Name => "businesscentral";
    public override int Port => 16;

    static readonly string[] Keys = { "id", "guid_id", "systemId" };

    JsonObject? Find(string set, string guid) =>
        Items(set).OfType<JsonObject>().FirstOrDefault(x => Keys.Any(k => string.Equals(Text(x[k]), guid, StringComparison.OrdinalIgnoreCase)));

    protected override async Task<bool> Handle(Call c)
    {
        string auth = c.Header("Authorization");
        bool ok = auth.StartsWith("Bearer ") ? EntraId.Current?.Signed(c) == true
            : auth.StartsWith("Basic ") && (Items("users").Count == 0 || Encoding.UTF8.GetString(Convert.FromBase64String(auth[6..])).Split(':', 2) is var up
                && Items("users").OfType<JsonObject>().Any(u => Text(u["username"]) == up[0] && Text(u["password"]) == up.ElementAtOrDefault(1)));
        if (!ok) { await c.Json(new { error = new { code = "Unauthorized", message = "The credentials are not valid." } }, 401); return true; }

        var m = Regex.Match(c.Path, @"^(?:.*?/)?([A-Za-z]+)(?:\(([0-9a-fA-F-]{36})\))?(?:/(pdfDocument|attachmentContent)(/pdfDocumentContent)?)?$");
        if (!m.Success) return false;
        string set = m.Groups[1].Value.ToLowerInvariant(), guid = m.Groups[2].Value, sub = m.Groups[3].Value;
        // the product's write pages for projects and customers write the records the read pages list
        set = set switch { "projectsimport" => "projects", "customersimport" => "customers", _ => set };
        string self = $"{c.Ctx.Request.Scheme}://{c.Ctx.Request.Host}{c.Ctx.Request.Path}";

        if (sub == "pdfDocument" && c.Method == "GET")
        {
            var doc = Where("documents", "key", guid).FirstOrDefault();
            if (doc == null) return false;
            if (m.Groups[4].Success)
            {
                c.Ctx.Response.ContentType = "application/pdf";
                await c.Ctx.Response.Body.WriteAsync(Convert.FromBase64String(Text(doc["base64"]) ?? ""));
                return true;
            }
            await c.Json(new JsonObject { ["id"] = guid, ["parentId"] = guid, ["pdfDocumentContent@odata.mediaReadLink"] = self + "/pdfDocumentContent" });
            return true;
        }
        if (sub == "attachmentContent" && c.Method == "PATCH")
        {
            var a = Find(set, guid);
            if (a == null) return false;
            lock (Lock) { a["contentSize"] = c.Bytes.Length; Save(set); }
            c.Ctx.Response.StatusCode = 204;
            return true;
        }
        if (sub != "") return false;
        if (c.Method == "GET" && guid == "")
        {
            var match = Query.OData(c.Q("$filter"));
            var list = Items(set).OfType<JsonObject>().Where(match).ToList();
            int skip = int.TryParse(c.Q("$skip"), out var s) ? s : 0;
            var page = list.Skip(skip).Take(100).ToList();
            var answer = new JsonObject { ["value"] = new JsonArray(Query.Copies(page).ToArray<JsonNode?>()) };
            if (skip + page.Count < list.Count)
                answer["@odata.nextLink"] = self + "?" + string.Join("&", c.Ctx.Request.Query.Where(q => q.Key != "$skip").Select(q => q.Key + "=" + Uri.EscapeDataString(q.Value!))
                    .Append("$skip=" + (skip + page.Count)));
            await c.Json(answer);
            return true;
        }
        if (c.Method == "GET")
        {
            var one = Find(set, guid);
            if (one == null) return false;
            await c.Json(one);
            return true;
        }
        if (c.Method == "POST" && guid == "")
        {
            var item = c.JsonBody!.AsObject();
            lock (Lock)
            {
                item["id"] ??= Guid.NewGuid().ToString();
                item["guid_id"] ??= Text(item["id"]);
                if (set == "customers" && item["str_no"] == null)
                    item["str_no"] = (Items(set).Select(x => long.TryParse(Text(x?["str_no"]), out var n) ? n : 0).DefaultIfEmpty(0).Max() + 1).ToString();
                item["systemModifiedAt"] = DateTime.UtcNow.ToString("o");
                if (set == "attachments") item["attachmentContent@odata.mediaEditLink"] = $"{self}({Text(item["id"])})/attachmentContent";
                Add(set, item, null!);
            }
            await c.Json(item, 201);
            return true;
        }
        if (c.Method == "PATCH" && guid != "")
        {
            var item = Find(set, guid);
            if (item == null) { await c.Json(new { error = new { code = "NotFound", message = $"{set}({guid}) does not exist." } }, 404); return true; }
            lock (Lock)
            {
                Query.Merge(item, c.JsonBody!.AsObject());
                item["systemModifiedAt"] = DateTime.UtcNow.ToString("o");
                Save(set);
            }
            await c.Json(item);
            return true;
        }
        return false;
    }
}
