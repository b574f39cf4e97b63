// Stand-in for Planon's supplier API (ZalsaLioExternalSyncPlanon Planon import 382, status export 383, file export 385), not part of the
// product. The config's Parameter1 points at it; its sign-in is the entraid stand-in. Collections:
//   keys:   the key pairs it accepts, {"subscription","planon"} (headers Ocp-Apim-Subscription-Key and X-Planon-Key)
//   orders: Planon orders as the import reads them ({number, status, type, start_date, reported_on, property{code},
//           comments[], attachments[], modified, ...}); the orders the export posts are added with a new number (one
//           above the highest numeric one held), their property as {code}
// Every call needs a bearer token entraid issued and a held key pair (401 otherwise).
//   GET  PlanonSuppliers/orders?modified_after&type      summaries {number,start_date} of the orders modified at or
//                                                         after modified_after and of that type (case-insensitive)
//   GET  PlanonSuppliers/orders/{number}                 one order (404 when not held)
//   POST PlanonSuppliers/orders                          adds the order sent, answers {number}
//   PUT  PlanonSuppliers/orders/{number}/status/{action} status becomes the action; the body is kept in status_updates
//   POST PlanonSuppliers/orders/{number}/attachments     adds the file sent to the order's attachments
using System.Globalization;
using System.Text.Json.Nodes;

class Planon : StandIn
{
    public override string Name => "planon";
    public override int Port => 52;

    protected override async Task<bool> Handle(Call c)
    {
        if (!c.Path.StartsWith("PlanonSuppliers/orders", StringComparison.OrdinalIgnoreCase)) return false;
        bool keys = Items("keys").OfType<JsonObject>().Any(k => Text(k["subscription"]) == c.Header("Ocp-Apim-Subscription-Key") && Text(k["planon"]) == c.Header("X-Planon-Key"));
        if (EntraId.Current?.Signed(c) != true || !keys)
        {
            await c.Json(new { statusCode = 401, message = "Access denied due to missing or invalid credentials." }, 401);
            return true;
        }
        string now = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ");
        if (c.Is("GET", "PlanonSuppliers/orders"))
        {
            DateTime? after = DateTime.TryParse(c.Q("modified_after"), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out var a) ? a : null;
            string type = c.Q("type");
            await c.Json(Items("orders").OfType<JsonObject>()
                .Where(o => after == null || DateTime.TryParse(Text(o["modified"]), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out var m) && m >= after)
                .Where(o => type == "" || string.Equals(Text(o["type"]), type, StringComparison.OrdinalIgnoreCase))
                .Select(o => new JsonObject { ["number"] = Text(o["number"]), ["start_date"] = o["start_date"]?.DeepClone() }).ToArray());
            return true;
        }
        if (c.Is("POST", "PlanonSuppliers/orders"))
        {
            var order = c.JsonBody!.AsObject();
            order["modified"] = now;
            // kept in the shape the orders are read in: property {code}, comments and attachments lists
            if (order["property"] is JsonValue code) order["property"] = new JsonObject { ["code"] = code.DeepClone() };
            order["comments"] ??= new JsonArray();
            order["attachments"] ??= new JsonArray();
            lock (Lock)
            {
                order["number"] = (Items("orders").Select(o => int.TryParse(Text(o?["number"]), out var n) ? n : 0).DefaultIfEmpty(0).Max() + 1).ToString();
                Add("orders", order, "number");
            }
            await c.Json(new { number = Text(order["number"]) });
            return true;
        }
        if (!c.Is(c.Method, "PlanonSuppliers/orders/([^/]+)(/.*)?")) return false;
        var held = Where("orders", "number", c[1]).FirstOrDefault();
        if (held == null)
        {
            await c.Json(new { statusCode = 404, message = $"Order {c[1]} not found." }, 404);
            return true;
        }
        if (c.Is("GET", "PlanonSuppliers/orders/([^/]+)"))
        {
            await c.Json(held);
            return true;
        }
        if (c.Is("PUT", "PlanonSuppliers/orders/([^/]+)/status/([a-z]+)"))
        {
            var update = c.JsonBody?.AsObject() ?? new JsonObject();
            update["action"] = c[2];
            update["time"] = now;
            lock (Lock)
            {
                held["status"] = c[2];
                held["modified"] = now;
                ((held["status_updates"] ??= new JsonArray()) as JsonArray)!.Add(update);
                Save("orders");
            }
            await c.Json(held);
            return true;
        }
        if (c.Is("POST", "PlanonSuppliers/orders/([^/]+)/attachments"))
        {
            lock (Lock)
            {
                ((held["attachments"] ??= new JsonArray()) as JsonArray)!.Add(c.JsonBody);
                held["modified"] = now;
                Save("orders");
            }
            await c.Json(new { filename = Text(c.JsonBody?["filename"]) });
            return true;
        }
        return false;
    }
}
