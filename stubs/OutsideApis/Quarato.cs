// Stand-in for the Quarato key-cabinet API (v2, Basic credentials), called by ZalsaLioExternalSyncQuarato's cabinet export (324) and log
// import (325) through QuaratoApiClient's client. None of this is part of the product. It holds "logs" (Idcab, Id, Time, KeyTag,
// UserTag, LogType as the number of QuaratoShared's enum) and "cabinetfiles" (what the export posts).
//   GET v2/cabinets/{idcab}/logs?IdFrom&DateFrom: the cabinet's logs with Id above IdFrom and Time from DateFrom on.
//   POST v2/cabinets/{idcab}/logs: adds a log (a new Id).
//   POST v2/cabinetfiles (multipart: CabinetId, File): keeps the file (its JSON) per cabinet; GET v2/cabinetfiles/{id}
//   gives the last one back. A call without Basic credentials gets 401.
using System.Text;
using System.Text.Json.Nodes;
using Microsoft.AspNetCore.WebUtilities;
using Microsoft.Net.Http.Headers;

class Quarato : StandIn
{
    public override string Name => "quarato";
    public override int Port => 22;

    protected override async Task<bool> Handle(Call c)
    {
        if (!c.Path.StartsWith("v2/")) return false;
        if (!c.Header("Authorization").StartsWith("Basic ", StringComparison.OrdinalIgnoreCase)) { await c.Text("", status: 401); return true; }
        if (c.Is("GET", "v2/cabinets/([^/]+)/logs"))
        {
            string idcab = c[1];
            int idFrom = int.TryParse(c.Q("IdFrom"), out var i) ? i : 0;
            DateTime from = DateTime.TryParse(c.Q("DateFrom"), out var d) ? d : DateTime.MinValue;
            await c.Json(new JsonArray(Where("logs", "Idcab", idcab)
                .Where(l => (int?)l["Id"] > idFrom && (!DateTime.TryParse(Text(l["Time"]), out var t) || t >= from))
                .OrderBy(l => (int?)l["Id"]).Select(l => l.DeepClone()).ToArray()));
            return true;
        }
        if (c.Is("POST", "v2/cabinets/([^/]+)/logs"))
        {
            var log = c.JsonBody!.AsObject();
            log["Idcab"] = c[1];
            log.Remove("Id");
            await c.Json(Add("logs", log));
            return true;
        }
        if (c.Is("POST", "v2/cabinetfiles"))
        {
            var boundary = HeaderUtilities.RemoveQuotes(MediaTypeHeaderValue.Parse(c.Ctx.Request.ContentType).Boundary).Value!;
            var reader = new MultipartReader(boundary, new MemoryStream(c.Bytes));
            var file = new JsonObject { ["Received"] = DateTime.Now.ToString("s") };
            for (var section = await reader.ReadNextSectionAsync(); section != null; section = await reader.ReadNextSectionAsync())
            {
                var disposition = ContentDispositionHeaderValue.Parse(section.ContentDisposition);
                var text = await new StreamReader(section.Body, Encoding.UTF8).ReadToEndAsync();
                file[HeaderUtilities.RemoveQuotes(disposition.Name).Value!] = disposition.FileName.HasValue ? JsonNode.Parse(text) : text;
            }
            if (Text(file["CabinetId"]) is not { Length: > 0 } || file["File"] == null) { await c.Json(new { error = "CabinetId and File are required" }, 400); return true; }
            Add("cabinetfiles", file, null!);
            await c.Text("");
            return true;
        }
        if (c.Is("GET", "v2/cabinetfiles/([^/]+)"))
        {
            var file = Where("cabinetfiles", "CabinetId", c[1]).LastOrDefault();
            if (file == null) { await c.Text("", status: 404); return true; }
            await c.Text(file["File"]!.ToJsonString(), "application/octet-stream");
            return true;
        }
        return false;
    }
}
