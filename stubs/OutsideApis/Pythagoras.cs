// Stand-in for the Pythagoras facility-management API (base URL = Parameter1, header api_key = Parameter2), called by
// ZalsaLioExternalSyncPythagoras's errand import (342) and work-order status export (346). None of this is part of the product. It holds
// "errands" (id, phaseName, updated (ms), errandValueMap, ...), "documents" (id, errandId, documentFileId, name, ...),
// "documentfiles" (id, data as base64), "values" (errandId, valueTypeId, id, uid, version, value, searchableValue)
// and "phases" (id, name), and keeps "executions".
//   GET errand/datainfo?pN[]=OP:field&pV[]=value: the errands whose field passes (GT/GE/LT/LE/EQ, numbers).
//   GET errand/{id}/erranddocument; GET documentfile/{id}/data (the file's bytes).
//   GET errand/{id}/valuetype/{v}/value (empty when it has none); PUT .../value/newdefault creates it empty;
//   PUT .../value stores value and searchableValue and steps the version.
//   POST errand/{id}/errandtypephasetypeflow/{phase}/execute: kept in "executions"; the errand moves to that phase
//   (its name from "phases" when held). An unknown errand gets 404, a call without the api_key header 401.
using System.Text.Json.Nodes;

class Pythagoras : StandIn
{
    public override string Name => "pythagoras";
    public override int Port => 24;

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Header("api_key") == "") { await c.Text("", status: 401); return true; }
        if (c.Is("GET", "errand/datainfo"))
        {
            IEnumerable<JsonObject> errands = Items("errands").OfType<JsonObject>();
            var names = c.Ctx.Request.Query["pN[]"].ToArray();
            var values = c.Ctx.Request.Query["pV[]"].ToArray();
            for (int i = 0; i < names.Length && i < values.Length; i++)
            {
                var (op, field, bound) = (names[i]!.Split(':')[0].ToUpperInvariant(), names[i]!.Split(':').Last(), decimal.Parse(values[i]!));
                errands = errands.Where(e => decimal.TryParse(Text(e[field]), out var v) && op switch
                    { "GT" => v > bound, "GE" => v >= bound, "LT" => v < bound, "LE" => v <= bound, _ => v == bound }).ToList();
            }
            await c.Json(new JsonArray(errands.Select(e => e.DeepClone()).ToArray()));
            return true;
        }
        if (c.Is("GET", @"documentfile/(\d+)/data"))
        {
            var file = Where("documentfiles", "id", c[1]).FirstOrDefault();
            if (file == null) { await c.Text("", status: 404); return true; }
            c.Ctx.Response.ContentType = "application/octet-stream";
            await c.Ctx.Response.Body.WriteAsync(Convert.FromBase64String(Text(file["data"]) ?? ""));
            return true;
        }
        if (!c.Is(c.Method, @"errand/(\d+)/(.+)")) return false;
        string errandId = c[1], rest = c[2];
        var errand = Where("errands", "id", errandId).FirstOrDefault();
        if (errand == null) { await c.Text("", status: 404); return true; }
        if (c.Is("GET", @"errand/\d+/erranddocument")) { await c.Json(new JsonArray(Where("documents", "errandId", errandId).Select(d => d.DeepClone()).ToArray())); return true; }
        if (c.Is(c.Method, @"errand/\d+/valuetype/(\d+)/value(/newdefault)?"))
        {
            string valueTypeId = c[1];
            bool newDefault = c[2] != "";
            JsonObject? value;
            lock (Lock) value = Items("values").OfType<JsonObject>().FirstOrDefault(v => Text(v["errandId"]) == errandId && Text(v["valueTypeId"]) == valueTypeId);
            if (c.Method == "GET") { if (value == null) await c.Text(""); else await c.Json(value); return true; }
            if (c.Method != "PUT") return false;
            long now = DateTimeOffset.Now.ToUnixTimeMilliseconds();
            if (value == null)
            {
                if (!newDefault) { await c.Text("", status: 404); return true; }
                value = Add("values", new JsonObject { ["errandId"] = int.Parse(errandId), ["valueTypeId"] = int.Parse(valueTypeId), ["uid"] = Guid.NewGuid().ToString(), ["version"] = 0, ["created"] = now, ["updated"] = now, ["value"] = null, ["searchableValue"] = null }, "id");
            }
            else if (!newDefault)
            {
                var body = c.JsonBody!;
                lock (Lock)
                {
                    value["value"] = body["value"]?.DeepClone();
                    value["searchableValue"] = body["searchableValue"]?.DeepClone();
                    value["version"] = ((int?)value["version"] ?? 0) + 1;
                    value["updated"] = now;
                    Save("values");
                }
            }
            await c.Json(value);
            return true;
        }
        if (c.Is("POST", @"errand/\d+/errandtypephasetypeflow/(\d+)/execute"))
        {
            Add("executions", new JsonObject { ["errandId"] = int.Parse(errandId), ["phaseTypeId"] = int.Parse(c[1]), ["time"] = DateTime.Now.ToString("s") }, null!);
            lock (Lock)
            {
                errand["currentPhaseTypeId"] = int.Parse(c[1]);
                if (Where("phases", "id", c[1]).FirstOrDefault() is { } phase) errand["phaseName"] = phase["name"]?.DeepClone();
                errand["updated"] = DateTimeOffset.Now.ToUnixTimeMilliseconds();
                Save("errands");
            }
            await c.Text("");
            return true;
        }
        return false;
    }
}
