// Stand-in for Briterix's order API (ZalsaLioExternalSyncBriterix project export, type 295), not part of the product. The config's Parameter1
// points at it, Parameter2 is the key. Collections:
//   keys:   the keys it accepts, {"key"} (query parameter key)
//   orders: the orders received, as the export sent them, with an id
//   POST setNewOrder.php?key   keeps the order and answers it with its id; a key it doesn't hold gets 403
using System.Text.Json.Nodes;

class Briterix : StandIn
{
    public override string Name => "briterix";
    public override int Port => 58;

    protected override async Task<bool> Handle(Call c)
    {
        if (!c.Is("POST", "(.*/)?setNewOrder.php")) return false;
        if (Where("keys", "key", c.Q("key")).Count == 0)
        {
            await c.Json(new { status = "error", message = "Invalid key" }, 403);
            return true;
        }
        var order = c.JsonBody!.AsObject();
        order["received"] = DateTime.Now.ToString("s");
        await c.Json(Add("orders", order, "id"));
        return true;
    }
}
