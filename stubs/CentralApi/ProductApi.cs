// The product's REST API, as the program calls it (a stand-in, no part of the product), on the admin port at
// [{systemId}/]v1/... (the api-url answer, ZalsaLioBackgroundWorkersGpsSumm's api.example/{systemId}/, and the configs' base URLs of ZalsaLioExternalSyncPythagoras, ZalsaLioExternalSyncVehicleImpor,
// ZalsaLioExternalSyncPlanon, ZalsaLioExternalSyncFastAPI). Every call needs header API-KEY with a key the product takes (Admin.Keys), or a bearer token issued here,
// else 401.
//   POST v1/Authentication/token (form Username, Password, Grant_Type=password; ZalsaLioValbeTraIntegrationHelpe's IntegrationHelper): a bearer token
//     for a user the run handed in "users" ({Username, Password}), kept in "tokens"; 400 invalid_grant otherwise
//   POST v1/sync/commands/invoke-sync {Id}: as the product runs the sync, stamps that external_sync_config row's run
//     in the database (time_lastrun, time_lastruncompleted, idle, no error; a resync drops back to active) and
//     answers {SyncKey (the row's), Changes: false, Error: null}; 404 for no such row. Kept in "invocations".
//   POST v1/object-item/commands/generate-logs-for-items is not served: a 404 as from an API without the command, on
//     which ZalsaLioExternalSyncRegenerateAl and ZalsaLioBackgroundWorkersDatabas make the object items' logs from their schedules themselves (the request is in requests.log)
//   POST v1/time-report/commands/create-imported-voucher {CompanyId, ExternalSyncId, TimeReportId, VoucherType}:
//     kept in "voucherrequests"; {"vouchertask": the "vouchertasks" items handed with that TimeReportId}
//   POST v1/trips/ProcessGeoshapeRules, v1/trips/ProcessSpeedLimit[?maxToProcess]: kept in "trips"
//   Work orders ("workorders": imported or handed, Id given on create):
//     POST v1/workorder/commands/import {CompanyId, ExternalSystem, UpdateIfExists, Data, ...}: the work order of that
//       ExternalSystem whose Data has the same value in the field an "importkeys" item names for it ({ExternalSystem,
//       Field}, a dotted path for a nested one, e.g. "Fi2Order.Id"; without one, the same Data) is Unmodified (2 =
//       Modified when UpdateIfExists and Data differs), else a new one is Created: {ImportResult, Data: {Id, ...}}
//     GET v1/workorder?page&rows&$filter&$select: the items and the database's work orders (each column without its
//       type prefix, str_external_system -> external_system, and the project's customtext1 as project_customtext1);
//       $filter of "field op value" joined by "and" (eq ne gt ge lt le; 'text', numbers, null, dates) over their
//       fields, case- and underscore-insensitively -> {rows, page, pageCount, totalCount}
//     POST|PUT v1/workorder/{id}/comments {content}: kept in "comments" (PUT adds only new content)
//     POST|PUT v1/workorder|project/{id}/files/{path} (multipart "files"): kept in "files" as {ResourceId, Resource
//       (workorder, project; workorder where a handed file has none), Filename, Path, Size, Modified, Url, Content
//       (base64)} (PUT adds only new paths); GET v1/workorder|project/{id}/files/{path} the bytes, 404 for none;
//       GET .../files/query/folder-structure?path the folder's files
//     GET v1/workorder/query/modified-files?path&modified: the work orders' files under path modified at or after
//       modified (the program's date text), without their Content
//   POST v1/ui/purge/rules/scheduled-run (ZalsaLioBackgroundWorkersDatabas's GDPR purge step): kept in "purgeruns" {Id, Time}, and answered with it
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;
using Microsoft.AspNetCore.WebUtilities;
using Microsoft.Data.SqlClient;
using Microsoft.Net.Http.Headers;

partial class Admin
{
    async Task<bool> Product(Call c)
    {
        var m = Regex.Match(c.Path, @"^(?:\d+/)?(v1/.*)$", RegexOptions.IgnoreCase);
        if (!m.Success) return false;
        c.Path = m.Groups[1].Value;
        if (c.Is("POST", "v1/Authentication/token"))
        {
            var form = c.Form;
            if (Items("users").OfType<JsonObject>().Any(u => Text(u["Username"]) == form.GetValueOrDefault("Username") && Text(u["Password"]) == form.GetValueOrDefault("Password")))
                await Token(c, form["Username"]);
            else await c.Json(new { error = "invalid_grant" }, 400);
            return true;
        }
        var bearer = c.Header("Authorization");
        if (!Keys().Contains(c.Header("API-KEY")) && !(bearer.StartsWith("Bearer ") && Where("tokens", "access_token", bearer[7..]).Count > 0))
        {
            await c.Json(new { Message = "Invalid API-KEY" }, 401);
            return true;
        }
        var body = (c.Ctx.Request.ContentType ?? "").Contains("json") ? c.JsonBody as JsonObject : null;
        if (c.Is("POST", "v1/sync/commands/invoke-sync"))
        {
            var id = (int)body!["Id"]!;
            var row = Query(@"update external_sync_config set str_syncerror = '', int_activity = 0, time_lastrun = getdate(), time_lastruncompleted = getdate(),
                int_status = case when int_status = 2 then 1 else int_status end where id = @id; select str_synckey from external_sync_config where id = @id", ("@id", id)).FirstOrDefault();
            if (row == null) { await c.Json(new { Message = $"Sync {id} not found" }, 404); return true; }
            Add("invocations", new JsonObject { ["SyncId"] = id, ["Time"] = DateTime.Now.ToString("s") });
            await c.Json(new { SyncKey = row[0] as string, Changes = false, Error = (string?)null });
        }
        else if (c.Is("POST", "v1/time-report/commands/create-imported-voucher"))
        {
            Add("voucherrequests", body!);
            await c.Json(new JsonObject { ["vouchertask"] = new JsonArray(Where("vouchertasks", "TimeReportId", Text(body!["TimeReportId"])!).Select(x => (JsonNode)x.DeepClone()).ToArray()) });
        }
        else if (c.Is("POST", "v1/ui/purge/rules/scheduled-run"))
            await c.Json(Add("purgeruns", new JsonObject { ["Time"] = DateTime.Now.ToString("s") }));
        else if (c.Is("POST", "v1/trips/(ProcessGeoshapeRules|ProcessSpeedLimit)"))
        {
            Add("trips", new JsonObject { ["Command"] = c[1], ["MaxToProcess"] = c.Q("maxToProcess"), ["Time"] = DateTime.Now.ToString("s") });
            await c.Text("");
        }
        else return await Workorders(c, body);
        return true;
    }

    async Task<bool> Workorders(Call c, JsonObject? body)
    {
        if (c.Is("POST", "v1/workorder/commands/import"))
        {
            var system = Text(body!["ExternalSystem"]);
            var field = Text(Where("importkeys", "ExternalSystem", system ?? "").FirstOrDefault()?["Field"]);
            string? Key(JsonNode? data) => field == null ? data?.ToJsonString()
                : Text(field.Split('.').Aggregate(data, (node, name) => (node as JsonObject)?.FirstOrDefault(p => string.Equals(p.Key, name, StringComparison.OrdinalIgnoreCase)).Value));
            int result;
            JsonObject workorder;
            lock (Lock)
            {
                workorder = Where("workorders", "ExternalSystem", system ?? "").FirstOrDefault(x => Key(x["Data"]) == Key(body["Data"]))!;
                if (workorder == null)
                {
                    workorder = Add("workorders", new JsonObject { ["ExternalSystem"] = system, ["CompanyId"] = body["CompanyId"]?.DeepClone(), ["Created"] = DateTime.Now.ToString("s"), ["Data"] = body["Data"]?.DeepClone() });
                    result = 3;
                }
                else if ((bool?)body["UpdateIfExists"] == true && workorder["Data"]?.ToJsonString() != body["Data"]?.ToJsonString())
                {
                    workorder["Data"] = body["Data"]?.DeepClone();
                    workorder["Modified"] = DateTime.Now.ToString("s");
                    Save("workorders");
                    result = 2;
                }
                else result = 1;
            }
            await c.Json(new JsonObject { ["ImportResult"] = result, ["Data"] = workorder.DeepClone() });
            return true;
        }
        if (c.Is("GET", "v1/workorder"))
        {
            var rows = Filter(Items("workorders").OfType<JsonObject>().Concat(DatabaseWorkorders()), c.Q("$filter")).ToList();
            int page = int.TryParse(c.Q("page"), out var p) && p > 0 ? p : 1, size = int.TryParse(c.Q("rows"), out var r) && r > 0 ? r : 100;
            var select = c.Q("$select").Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);
            var pageRows = rows.Skip((page - 1) * size).Take(size).Select(x => select.Length == 0 ? x.DeepClone() : new JsonObject(x.Where(f => f.Key == "Id" || select.Contains(f.Key, StringComparer.OrdinalIgnoreCase)).Select(f => KeyValuePair.Create(f.Key, f.Value?.DeepClone()))));
            await c.Json(new JsonObject { ["rows"] = new JsonArray(pageRows.ToArray()), ["page"] = page, ["pageCount"] = (rows.Count + size - 1) / size, ["totalCount"] = rows.Count });
            return true;
        }
        if (c.Is(c.Method, @"v1/workorder/(\d+)/comments") && (c.Method == "POST" || c.Method == "PUT"))
        {
            var content = Text(body!["content"]);
            var comment = c.Method == "PUT" ? Where("comments", "reference", c[1]).FirstOrDefault(x => Text(x["content"]) == content) : null;
            comment ??= Add("comments", new JsonObject { ["reference"] = int.Parse(c[1]), ["content"] = content, ["isSystemComment"] = false, ["created"] = DateTime.Now.ToString("s") }, "commentId");
            await c.Json(comment);
            return true;
        }
        if (c.Is("GET", "v1/workorder/query/modified-files"))
        {
            var path = c.Q("path").Trim('/');
            var since = DateTime.TryParse(c.Q("modified"), CultureInfo.InvariantCulture, DateTimeStyles.None, out var d) ? d : DateTime.MinValue;
            var files = Files("workorder", null).Where(f => (Text(f["Path"]) ?? "").StartsWith(path) && DateTime.TryParse(Text(f["Modified"]), CultureInfo.InvariantCulture, DateTimeStyles.None, out var m) && m >= since);
            await c.Json(new JsonArray(files.Select(Info).ToArray()));
            return true;
        }
        if (c.Is("GET", @"v1/(workorder|project)/(\d+)/files/query/folder-structure"))
        {
            var path = c.Q("path").Trim('/');
            var files = Files(c[1], c[2]).Where(f => (Text(f["Path"]) ?? "").StartsWith(path)).Select(Info);
            await c.Json(new JsonObject { ["Id"] = int.Parse(c[2]), ["Name"] = path, ["Path"] = path, ["HasWriteAccess"] = true, ["Files"] = new JsonArray(files.ToArray()) });
            return true;
        }
        if (c.Is("GET", @"v1/(workorder|project)/(\d+)/files/(.+)"))
        {
            var file = Files(c[1], c[2]).FirstOrDefault(f => Text(f["Path"]) == c[3]);
            if (file == null) { await c.Json(new { Message = "No file " + c[3] }, 404); return true; }
            await c.Ctx.Response.Body.WriteAsync(Convert.FromBase64String(Text(file["Content"])!));
            return true;
        }
        if (c.Is(c.Method, @"v1/(workorder|project)/(\d+)/files/?(.*)") && (c.Method == "POST" || c.Method == "PUT"))
        {
            var results = new JsonArray();
            var reader = new MultipartReader(HeaderUtilities.RemoveQuotes(MediaTypeHeaderValue.Parse(c.Ctx.Request.ContentType).Boundary).Value!, new MemoryStream(c.Bytes));
            for (var section = await reader.ReadNextSectionAsync(); section != null; section = await reader.ReadNextSectionAsync())
            {
                var name = section.GetContentDispositionHeader()?.FileName.Value?.Trim('"') ?? "";
                var bytes = new MemoryStream();
                await section.Body.CopyToAsync(bytes);
                var path = (c[3].Trim('/') + "/" + name).TrimStart('/');
                var existing = Files(c[1], c[2]).FirstOrDefault(f => Text(f["Path"]) == path);
                var info = c.Method == "PUT" && existing != null ? existing : Add("files", new JsonObject
                {
                    ["ResourceId"] = int.Parse(c[2]), ["Resource"] = c[1].ToLowerInvariant(), ["Filename"] = name, ["Path"] = path, ["Size"] = bytes.Length,
                    ["Modified"] = DateTime.Now.ToString("s"), ["Url"] = $"{Url}/v1/{c[1]}/{c[2]}/files/{path}", ["Content"] = Convert.ToBase64String(bytes.ToArray()),
                });
                results.Add(new JsonObject { ["Filename"] = name, ["Success"] = info != existing, ["Error"] = info == existing ? "The file exists" : null, ["FileInfo"] = Info(info) });
            }
            await c.Json(results);
            return true;
        }
        return false;
    }

    /// <summary>The kept files of a work order or project (id null: of every one); a handed file without Resource is a work order's.</summary>
    List<JsonObject> Files(string resource, string? id)
    {
        lock (Lock) return Items("files").OfType<JsonObject>()
            .Where(f => (id == null || Text(f["ResourceId"]) == id) && string.Equals(Text(f["Resource"]) ?? "workorder", resource, StringComparison.OrdinalIgnoreCase)).ToList();
    }

    /// <summary>A kept file as the API describes it: without its Content.</summary>
    static JsonNode Info(JsonObject file) { var x = file.DeepClone().AsObject(); x.Remove("Content"); return x; }

    /// <summary>The database's work orders, as the product's API lists them (what the program wrote there included).</summary>
    IEnumerable<JsonObject> DatabaseWorkorders()
    {
        if (_sql == "") return [];
        using var connection = new SqlConnection(_sql);
        connection.Open();
        using var command = new SqlCommand(@"select w.*, p.str_customtext1 as str_project_customtext1 from workorder w left join project p on p.int_company = w.int_company
            and p.int_project0 = w.int_project0 and p.int_project1 = w.int_project1 and p.int_project2 = w.int_project2", connection);
        using var reader = command.ExecuteReader();
        var rows = new List<JsonObject>();
        while (reader.Read())
        {
            var row = new Dictionary<string, object>();
            for (int i = 0; i < reader.FieldCount; i++)
                if (!reader.IsDBNull(i)) row[Regex.Replace(reader.GetName(i), "^[a-z]+_", "")] = reader.GetValue(i) is DateTime d ? d.ToString("s") : reader.GetValue(i);
            rows.Add(JsonSerializer.SerializeToNode(row)!.AsObject());
        }
        return rows;
    }

    /// <summary>The items that meet every "field op value" condition of an OData $filter joined by "and".</summary>
    static IEnumerable<JsonObject> Filter(IEnumerable<JsonObject> items, string filter)
    {
        foreach (var condition in Regex.Split(filter.Trim(), @"\s+and\s+", RegexOptions.IgnoreCase).Where(x => x != ""))
        {
            var m = Regex.Match(condition, @"^(\w+)\s+(eq|ne|gt|ge|lt|le)\s+(.+)$", RegexOptions.IgnoreCase);
            if (!m.Success) throw new ArgumentException("filter not understood: " + condition);
            string field = m.Groups[1].Value, op = m.Groups[2].Value.ToLowerInvariant(), literal = m.Groups[3].Value.Trim();
            string? value = literal == "null" ? null : literal.Trim('\'');
            items = items.Where(x =>
            {
                var have = Text(x.FirstOrDefault(p => string.Equals(p.Key.Replace("_", ""), field.Replace("_", ""), StringComparison.OrdinalIgnoreCase)).Value);
                if (have == null || value == null) return op == "eq" ? have == value : op == "ne" && have != value;
                int cmp = decimal.TryParse(have, CultureInfo.InvariantCulture, out var a) && decimal.TryParse(value, CultureInfo.InvariantCulture, out var b) ? a.CompareTo(b)
                    : DateTime.TryParse(have, CultureInfo.InvariantCulture, out var d1) && DateTime.TryParse(value, CultureInfo.InvariantCulture, out var d2) ? d1.CompareTo(d2)
                    : string.Compare(have, value, StringComparison.OrdinalIgnoreCase);
                return op switch { "eq" => cmp == 0, "ne" => cmp != 0, "gt" => cmp > 0, "ge" => cmp >= 0, "lt" => cmp < 0, _ => cmp <= 0 };
            }).ToList();
        }
        return items;
    }
}
