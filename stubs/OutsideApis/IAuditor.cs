// Stand-in for the IAuditor task API as part ZalsaLioExternalSyncIAuditor calls it. Not part of the product.
//   Bearer token required; when "tokens" holds records ({"access_token": ...}) only those are accepted (401 otherwise).
//   POST tasks/v1/actions/list {offset, filters: [{field: {operator: IN, value: [...]}}, {field: {from: {operator: GTE,
//   value}}}]}: the "tasks" records (task objects) that pass every filter, 100 from offset, as {actions: [{task}],
//   total}.
//   PUT tasks/v1/actions/{task_id}/description {description} and .../status {status_id}: stored on the task (the id
//   dashed or as "action_" and its hex digits).
using System.Text.Json.Nodes;

class IAuditor : StandIn
{
    public override string Name => "iauditor";
    public override int Port => 12;

    protected override async Task<bool> Handle(Call c)
    {
        string bearer = c.Header("Authorization").Replace("Bearer ", "");
        if (bearer == "" || Items("tokens").Count > 0 && Where("tokens", "access_token", bearer).Count == 0)
        {
            await c.Json(new { message = "Unauthorized" }, 401);
            return true;
        }
        if (c.Is("POST", @"(?:.*/)?tasks/v1/actions/list"))
        {
            var body = c.JsonBody!;
            int offset = body["offset"]?.GetValue<int>() ?? 0;
            var tasks = Items("tasks").OfType<JsonObject>().Where(t => (body["filters"] as JsonArray ?? new JsonArray()).OfType<JsonObject>()
                .SelectMany(f => f).All(f => Passes(t[f.Key], f.Value!.AsObject()))).ToList();
            await c.Json(new JsonObject
            {
                ["actions"] = new JsonArray(Query.Copies(tasks.Skip(offset).Take(100)).Select(t => (JsonNode?)new JsonObject { ["task"] = t }).ToArray()),
                ["total"] = tasks.Count,
            });
            return true;
        }
        if (c.Is("PUT", @"(?:.*/)?tasks/v1/actions/([^/]+)/(description|status)"))
        {
            var task = Items("tasks").OfType<JsonObject>().FirstOrDefault(t => Id(Text(t["task_id"])) == Id(c[1]));
            if (task == null) { await c.Json(new { message = "task not found" }, 404); return true; }
            lock (Lock)
            {
                Query.Merge(task, c.JsonBody!.AsObject());
                task["modified_at"] = DateTime.UtcNow.ToString("s") + "Z";
                Save("tasks");
            }
            await c.Json(new { task_id = c[1] });
            return true;
        }
        return false;
    }

    /// <summary>A task id in either form the API takes: dashed, or "action_" and the hex digits.</summary>
    static string Id(string? id) => (id ?? "").Replace("action_", "").Replace("-", "").ToLowerInvariant();

    static bool Passes(JsonNode? field, JsonObject filter)
    {
        if (filter["operator"] is JsonNode op && Text(op) == "IN")
            return (filter["value"] as JsonArray ?? new JsonArray()).Any(v => Query.Compare(field, Text(v) ?? "") == 0);
        foreach (var (bound, cond) in new[] { ("from", filter["from"]), ("to", filter["to"]) })
        {
            if (cond is not JsonObject o) continue;
            string oper = Text(o["operator"])?.ToLowerInvariant() switch { "gte" => "ge", "gt" => "gt", "lte" => "le", "lt" => "lt", var x => x ?? "eq" };
            if (!Query.Matches(field, oper, Text(o["value"]) ?? "")) return false;
        }
        return true;
    }
}
