// Stand-in for the CloudConvert v2 file-conversion API (api.cloudconvert.com and sync.api.cloudconvert.com, fixed in
// ZalsaLioExternalSyncAgresso's supplier-invoice import) that MelroroToolsPdf's converter calls; no part of the product, and no converter: it hands back
// the converted file the run gave it for the uploaded file's name. Data: "keys" ({key}, the API keys it takes, as
// Bearer); "conversions" ({filename, pdf (base64)}). Jobs it ran are kept in "jobs" (with the uploaded file).
//   POST /v2/jobs {tasks: {import: import/base64, convert, export: export/url}} -> {data: job}; 401 for an unknown key
//   GET  /v2/jobs/{id} -> {data: job}: "finished" with the export task's file url, or "error" when no conversion is held
//   GET  /v2/files/{id} -> the converted file
using System.Text.Json.Nodes;

class CloudConvert : StandIn
{
    public override string Name => "cloudconvert";
    public override int Port => 37;
    public override string[] Hosts => new[] { "api.cloudconvert.com", "sync.api.cloudconvert.com" };

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Path.StartsWith("v2/jobs") && Where("keys", "key", c.Header("Authorization").Replace("Bearer ", "")).Count == 0)
        {
            await c.Json(new { message = "Unauthenticated.", code = "UNAUTHENTICATED" }, 401);
            return true;
        }
        if (c.Is("POST", "v2/jobs"))
        {
            var tasks = c.JsonBody?["tasks"] as JsonObject ?? new JsonObject();
            var import = tasks.Select(t => t.Value).OfType<JsonObject>().FirstOrDefault(t => Text(t["operation"]) == "import/base64");
            string filename = Text(import?["filename"]) ?? "";
            var conversion = Where("conversions", "filename", filename).FirstOrDefault();
            var id = Guid.NewGuid().ToString();
            var jobTasks = new JsonArray();
            foreach (var t in tasks)
            {
                var task = new JsonObject { ["name"] = t.Key, ["operation"] = Text(t.Value?["operation"]), ["status"] = "finished" };
                if (Text(t.Value?["operation"]) == "convert" && conversion == null) { task["status"] = "error"; task["message"] = "No conversion held for " + filename; }
                if (Text(t.Value?["operation"]) == "export/url" && conversion != null)
                    task["result"] = new JsonObject { ["files"] = new JsonArray(new JsonObject { ["filename"] = Path.ChangeExtension(filename, ".pdf"), ["url"] = $"{Url}/v2/files/{id}" }) };
                jobTasks.Add(task);
            }
            var job = Add("jobs", new JsonObject
            {
                ["id"] = id, ["status"] = conversion == null ? "error" : "finished", ["created_at"] = DateTime.UtcNow.ToString("o"), ["tasks"] = jobTasks,
                ["file"] = Text(import?["file"]), ["filename"] = filename, ["pdf"] = conversion == null ? null : Text(conversion["pdf"]),
            }, null!);
            await c.Json(new JsonObject { ["data"] = Public(job) }, 201);
            return true;
        }
        if (c.Is("GET", "v2/jobs/([^/]+)"))
        {
            var job = Where("jobs", "id", c[1]).FirstOrDefault();
            if (job == null) { await c.Json(new { message = "Job not found" }, 404); return true; }
            await c.Json(new JsonObject { ["data"] = Public(job) });
            return true;
        }
        if (c.Is("GET", "v2/files/([^/]+)"))
        {
            var pdf = Text(Where("jobs", "id", c[1]).FirstOrDefault()?["pdf"]);
            if (pdf == null) return false;
            c.Ctx.Response.ContentType = "application/pdf";
            await c.Ctx.Response.Body.WriteAsync(Convert.FromBase64String(pdf));
            return true;
        }
        return false;
    }

    static JsonObject Public(JsonObject job) => new() { ["id"] = Text(job["id"]), ["status"] = Text(job["status"]), ["created_at"] = Text(job["created_at"]), ["tasks"] = job["tasks"]!.DeepClone() };
}
