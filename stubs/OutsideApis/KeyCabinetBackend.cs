// Stand-in for the key-cabinet calls that ZalsaLioExternalSyncQuarato (cabinet export 324, log import 325) makes on the product's own API
// (Parameter4 URL, header API-KEY), for runs on this machine. None of this is part of the product. It holds "cabinets"
// (Idcab, Name, AlcoholLockFrequency), "keys" (Idcab, Position, Name, KeyNumber, Tag), "users" and "admins" (Idcab,
// UserNo, Name, Tag, AlcoholLockFrequency, KeyTagAccesses).
//   GET key-cabinet, key-cabinet/{idcab}/keys|users|admins: those records.
//   POST key-cabinet/commands/check-out-key|check-in-key (KeycardTag, SalesmanBadge, Date): kept in the collection of
//   the command's name and noted on the key (CheckedOutBy, CheckedOut / CheckedIn); a tag no key holds gets 400.
//   POST key-cabinet/commands/illegal-opening|alcotest-fail: kept in the collection of its name.
// A call without an API-KEY header gets 401.
using System.Text.Json.Nodes;

class KeyCabinetBackend : StandIn
{
    public override string Name => "keycabinet";
    public override int Port => 23;

    protected override async Task<bool> Handle(Call c)
    {
        if (!c.Path.StartsWith("key-cabinet")) return false;
        if (c.Header("API-KEY") == "") { await c.Text("", status: 401); return true; }
        if (c.Is("GET", "key-cabinet")) { await c.Json(Items("cabinets")); return true; }
        if (c.Is("GET", "key-cabinet/([^/]+)/(keys|users|admins)")) { await c.Json(new JsonArray(Where(c[2], "Idcab", c[1]).Select(x => x.DeepClone()).ToArray())); return true; }
        if (!c.Is("POST", "key-cabinet/commands/(check-out-key|check-in-key|illegal-opening|alcotest-fail)")) return false;
        var command = c.JsonBody!.AsObject();
        if (c[1].StartsWith("check-"))
        {
            var key = Where("keys", "Tag", Text(command["KeycardTag"]) ?? "").FirstOrDefault();
            if (key == null) { await c.Json(new { error = "No key has tag " + Text(command["KeycardTag"]) }, 400); return true; }
            lock (Lock)
            {
                key["CheckedOutBy"] = c[1] == "check-out-key" ? command["SalesmanBadge"]?.DeepClone() : null;
                key[c[1] == "check-out-key" ? "CheckedOut" : "CheckedIn"] = command["Date"]?.DeepClone();
                Save("keys");
            }
        }
        Add(c[1], command);
        await c.Text("");
        return true;
    }
}
