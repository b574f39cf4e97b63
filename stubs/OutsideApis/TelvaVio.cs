// Stand-in for the TelvaVio web-shop API as part ZalsaLioExternalSyncTelvaVio calls it (form POSTs, the key as a form field). Not part of the
// product.
//   POST {list}/fetchlist (list: webshoporder, webshoporderitems, pickupfurniture, rearrangements): the records of the
//   collection of that name whose fields match every search_datafield_X form value (IS_NULL: empty or absent), as
//   {"errorcode":"0","message":[{"item":{...}}]}.
//   POST {list}/edit/{f_id}: stores every form field but the key on the record with that f_id.
//   When "keys" holds records ({"key": ...}), a key not among them gets errorcode 1; so does an unknown f_id.
using System.Text.Json.Nodes;

class TelvaVio : StandIn
{
    public override string Name => "telvavio";
    public override int Port => 11;

    protected override async Task<bool> Handle(Call c)
    {
        if (!c.Is("POST", @"(?:.*/)?(webshoporder|webshoporderitems|pickupfurniture|rearrangements)/(fetchlist|edit/(.+))")) return false;
        string list = c[1];
        var form = c.Form;
        if (Items("keys").Count > 0 && Where("keys", "key", form.GetValueOrDefault("key") ?? "").Count == 0)
        {
            await c.Json(new { errorcode = "1", message = "Invalid key", inputErrors = new[] { new { message = "key" } } });
            return true;
        }
        if (c[2] == "fetchlist")
        {
            var search = form.Where(f => f.Key.StartsWith("search_datafield_")).ToDictionary(f => f.Key["search_datafield_".Length..], f => f.Value);
            var found = Items(list).OfType<JsonObject>().Where(i => search.All(s => s.Value == "IS_NULL"
                ? string.IsNullOrEmpty(Text(i[s.Key])) : string.Equals(Text(i[s.Key]), s.Value, StringComparison.OrdinalIgnoreCase)));
            await c.Json(new JsonObject
            {
                ["errorcode"] = "0",
                ["message"] = new JsonArray(Query.Copies(found).Select(i => (JsonNode?)new JsonObject { ["item"] = i }).ToArray()),
            });
            return true;
        }
        var item = Where(list, "f_id", c[3]).FirstOrDefault();
        if (item == null)
        {
            await c.Json(new { errorcode = "1", message = $"No {list} with id {c[3]}" });
            return true;
        }
        lock (Lock)
        {
            foreach (var (k, v) in form.Where(f => f.Key != "key")) item[k] = v;
            Save(list);
        }
        await c.Json(new { errorcode = "0", message = "Saved" });
        return true;
    }
}
