// Stand-in for the Next API as part ZalsaLioExternalSyncNext calls it (under the config's Parameter1). Not part of the product.
//   POST token (form, grant_type=password: username = database number, password = API key, client_id, client_secret):
//   a bearer token; when "clients" holds records, only a form whose client_id, client_secret, username and password
//   match one record's (those it has) gets one (401 otherwise). Every other call needs a token given here (401 otherwise).
//   A path's name segments name the collection, its number segments ids: user, resource, project, workorder,
//   additionalworkorder, workorderrow, itemunit, type/measuringmethodtype, type/transportationtype, status/workorder,
//   status/project; resource/fuel and resource/article hold resourceid, workorder/{id}/despatch workorderid,
//   additionalworkorder/{id}/despatch additionalworkorderid (collections resource_fuel, workorder_despatch, ...).
//   GET lists: filter_str (JSON object of field, field__ge/__gt/__le/__lt/__ne/__in: value; all must hold), page,
//   size (default 100), as {page, pages, items}; resource/fuel/{n} and resource/article/{n} list those of resource n.
//   GET {name}/{id}: one record. POST creates (next id, created/changed stamped; articleid from the query kept),
//   PUT {name}/{id} updates.
using System.Text.Json;
using System.Text.Json.Nodes;

class Next : StandIn
{
    public override string Name => "next";
    public override int Port => 14;

    static readonly string[] Roots = { "token", "user", "resource", "project", "workorder", "additionalworkorder", "workorderrow", "itemunit", "type", "status" };

    protected override async Task<bool> Handle(Call c)
    {
        var all = c.Path.Split('/');
        int start = Array.FindIndex(all, s => Roots.Contains(s.ToLowerInvariant()));
        if (start < 0) return false;
        var seg = all[start..];
        if (seg[0] == "token" && c.Method == "POST")
        {
            var form = c.Form;
            if (Items("clients").Count > 0 && !Items("clients").OfType<JsonObject>().Any(r => new[] { "client_id", "client_secret", "username", "password" }
                    .All(f => r[f] == null || form.GetValueOrDefault(f) == Text(r[f]))))
            {
                await c.Json(new { detail = "Incorrect credentials" }, 401);
                return true;
            }
            await Token(c, form.GetValueOrDefault("username") ?? "");
            return true;
        }
        if (Where("tokens", "access_token", c.Header("Authorization").Replace("Bearer ", "")).Count == 0)
        {
            await c.Json(new { detail = "Not authenticated" }, 401);
            return true;
        }
        // name segments and ids: workorder/5/despatch/2 -> collection workorder_despatch, parent workorderid 5, id 2
        string collection; string? parentField = null, parentId = null, id = null;
        if (seg.Length >= 3 && int.TryParse(seg[1], out _) && !int.TryParse(seg[2], out _))
        {
            collection = seg[0] + "_" + seg[2]; parentField = seg[0] + "id"; parentId = seg[1]; id = seg.Length > 3 ? seg[3] : null;
        }
        else
        {
            var names = seg.TakeWhile(s => !int.TryParse(s, out _)).ToList();
            collection = string.Join("_", names).ToLowerInvariant();
            id = seg.Length > names.Count ? seg[names.Count] : null;
            if (c.Method == "GET" && id != null && names.Count == 2 && names[0] == "resource") { parentField = "resourceid"; parentId = id; id = null; }
            if (names.Count == 2 && names[0] == "type") collection = names[1];
        }

        if (c.Method == "GET" && id == null)
        {
            var conditions = c.Q("filter_str") is var f && f != "" ? JsonNode.Parse(f)!.AsObject() : new JsonObject();
            var list = Items(collection).OfType<JsonObject>().Where(i => (parentField == null || Text(i[parentField]) == parentId) && conditions.All(x => Holds(i, x.Key, x.Value))).ToList();
            int page = int.TryParse(c.Q("page"), out var p) ? p : 1, size = int.TryParse(c.Q("size"), out var s) ? s : 100;
            await c.Json(new JsonObject
            {
                ["page"] = page,
                ["pages"] = (list.Count + size - 1) / size,
                ["items"] = new JsonArray(Query.Copies(Query.Page(list, page, size)).ToArray<JsonNode?>()),
            });
            return true;
        }
        if (c.Method == "GET")
        {
            var one = Where(collection, "id", id!).FirstOrDefault();
            if (one == null) return false;
            await c.Json(one);
            return true;
        }
        if (c.Method == "POST" && id == null)
        {
            var item = c.JsonBody!.AsObject();
            item.Remove("id");
            if (parentField != null) item[parentField] = int.Parse(parentId!);
            if (c.Q("articleid") != "") item["articleid"] = int.Parse(c.Q("articleid"));
            item["created"] = DateTime.Now.ToString("s");
            item["changed"] = DateTime.Now.ToString("s");
            await c.Json(Add(collection, item, "id"));
            return true;
        }
        if (c.Method == "PUT" && id != null)
        {
            var item = Where(collection, "id", id).FirstOrDefault();
            if (item == null) { await c.Json(new { detail = "Not found" }, 404); return true; }
            lock (Lock)
            {
                var changes = c.JsonBody!.AsObject();
                changes.Remove("id");
                Query.Merge(item, changes);
                if (c.Q("articleid") != "") item["articleid"] = int.Parse(c.Q("articleid"));
                item["changed"] = DateTime.Now.ToString("s");
                Save(collection);
            }
            await c.Json(item);
            return true;
        }
        return false;
    }

    static bool Holds(JsonObject item, string key, JsonNode? value)
    {
        var parts = key.Split("__");
        var field = item[parts[0]];
        string op = parts.Length > 1 ? parts[1] : "eq";
        if (op == "in") return (value as JsonArray ?? new JsonArray()).Any(v => Query.Compare(field, Text(v) ?? "") == 0);
        return field != null && Query.Matches(field, op, value is JsonValue v && v.GetValueKind() is JsonValueKind.True or JsonValueKind.False ? (v.GetValue<bool>() ? "true" : "false") : Text(value) ?? "");
    }
}
