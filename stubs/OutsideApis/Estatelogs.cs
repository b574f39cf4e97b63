// Stand-in for Estatelogs' service-request API (ZalsaLioExternalSyncEstatelogs import 254, status export 285), not part of the product. The
// config's Parameter1 points at it (ending in "/"). Collections:
//   tokens:           the API tokens it accepts, {"token"} (header Authorization: Token <token>)
//   service-requests: service requests as the import reads them ({uuid, reference, information{description,status,
//                     submitter{name,email,telephone}}, created{datetime}, property{uuid,name}, ...})
//   GET  service-requests/?page&status&createdDatetimeStart   {data,meta{pages,generated},links}: pages of 20 of the
//        requests with that information.status, created at or after createdDatetimeStart
//   POST service-requests/{uuid}/status-updates/   keeps the update in the request's status_updates, sets its
//        information.status, answers {data:{uuid,status,message,minutes_taken,service_request{uuid},created}}
using System.Globalization;
using System.Text.Json.Nodes;

class Estatelogs : StandIn
{
    const int PageSize = 20;

    public override string Name => "estatelogs";
    public override int Port => 55;

    protected override async Task<bool> Handle(Call c)
    {
        if (!c.Path.StartsWith("service-requests", StringComparison.OrdinalIgnoreCase)) return false;
        string auth = c.Header("Authorization");
        if (!auth.StartsWith("Token ") || Where("tokens", "token", auth.Substring(6)).Count == 0)
        {
            await c.Json(new { detail = "Invalid token." }, 401);
            return true;
        }
        if (c.Is("GET", "service-requests"))
        {
            DateTime? from = DateTime.TryParse(c.Q("createdDatetimeStart"), CultureInfo.InvariantCulture, DateTimeStyles.None, out var f) ? f : null;
            var all = Items("service-requests").OfType<JsonObject>()
                .Where(r => c.Q("status") == "" || Text(r["information"]?["status"]) == c.Q("status"))
                .Where(r => from == null || DateTime.TryParse(Text(r["created"]?["datetime"]), CultureInfo.InvariantCulture, DateTimeStyles.None, out var d) && d >= from)
                .ToList();
            int page = int.TryParse(c.Q("page"), out var p) && p > 0 ? p : 1;
            await c.Json(new JsonObject
            {
                ["data"] = new JsonArray(all.Skip((page - 1) * PageSize).Take(PageSize).Select(r => r.DeepClone()).ToArray()),
                ["meta"] = new JsonObject { ["pages"] = (all.Count + PageSize - 1) / PageSize, ["generated"] = DateTime.Now.ToString("s") },
                ["links"] = new JsonObject(),
            });
            return true;
        }
        if (!c.Is("POST", "service-requests/([^/]+)/status-updates")) return false;
        var request = Where("service-requests", "uuid", c[1]).FirstOrDefault();
        if (request == null)
        {
            await c.Json(new { detail = "Not found." }, 404);
            return true;
        }
        var update = c.JsonBody!.AsObject();
        update["uuid"] = Guid.NewGuid().ToString();
        update["created"] = new JsonObject { ["datetime"] = DateTime.Now.ToString("s") };
        lock (Lock)
        {
            ((request["status_updates"] ??= new JsonArray()) as JsonArray)!.Add(update);
            ((request["information"] ??= new JsonObject()) as JsonObject)!["status"] = Text(update["status"]);
            Save("service-requests");
        }
        await c.Json(new JsonObject
        {
            ["data"] = new JsonObject
            {
                ["uuid"] = Text(update["uuid"]), ["status"] = Text(update["status"]), ["message"] = update["message"]?.DeepClone(),
                ["minutes_taken"] = update["minutes_taken"]?.DeepClone(), ["service_request"] = new JsonObject { ["uuid"] = c[1] },
                ["created"] = update["created"]!.DeepClone(),
            }
        }, 201);
        return true;
    }
}
