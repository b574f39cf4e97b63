// Stand-in for the Visma.net ERP API and its sign-in host (connect.visma.com), as part ZalsaLioExternalSyncVismaNet calls them. Not part of
// the product.
//   POST connect/token (client_credentials, tenant_id): a bearer token; when "clients" holds records, only a
//   client_id/client_secret (and tenant_id, when the record has one) pair found there gets one.
//   The API under the config's Parameter1 (any path prefix before v1/ or v2/), bearer token required (401 otherwise):
//   GET {v}/{resource}: the collection named by the resource (lower case: customer, supplier, inventory, account,
//   currency, customerpayment, customerinvoice, customercreditnote, customersalesprice, supplierpayment,
//   supplierinvoice, journaltransaction), filtered by lastModifiedDateTime (with lastModifiedDateTimeCondition),
//   periodId (financialPeriod), released=1, status=active and any other field=value; paged by pageNumber/pageSize
//   (default 100), each item then carrying metadata.totalCount. GET {v}/{resource}/{key} one item (key: number,
//   inventoryNumber or referenceNumber; supplierinvoice/{documentType}/{key}). GET .../{key}/print: the "documents"
//   record {resource, key, base64} of that document.
//   POST {v}/{resource}: keeps the record as it is read back ({"value": x} fields stored as x, null fields and fields
//   sent as {} left out, a line's subaccount array of segments as {segments: [...]}), gives it the next key when it
//   has none, answers 201 with Location .../{resource}/{key} (supplierinvoice/{documentType}/{key}, as its item route).
//   A created supplierinvoice's lines get lineNumber 1..n, and it gets what the service works out: exchangeRate (the
//   rate sent, else 1 for the company's own currency, the "currency" record with isBaseCurrency true, which an invoice
//   sent without currencyId takes, else the "rate" of the "currencyrates" record {currency, rate} for its currencyId;
//   none found: no exchangeRate, no line cost, no detailTotal), each line's cost = costInCurrency x rate (2 decimals),
//   detailTotal and detailTotalInCurrency (the lines' sums) and status (Hold where hold is true, else Balanced; Open
//   stays). PUT .../{key} updates the fields sent; of a supplierinvoice, the invoiceLines by their operation (Insert
//   adds a line with the next lineNumber, Update and Delete change or remove the line of that lineNumber), then what
//   the service works out again (a currencyId changed without a rate drops the old rate). DELETE removes;
//   POST supplierinvoice/{documentType}/{key}/action/release sets status Open; POST
//   .../attachment (multipart) keeps {resource, key, fileName, size} in "attachments".
//   dimension/subaccount: the "segments" collection ({segmentId, description, segmentValues: [{valueId, description,
//   active}]}): GET all as {segments}, GET /{segmentId} one, PUT /{segmentId} {segmentValues: [{operation, value,
//   description, active}]} inserts or updates values.
using System.Globalization;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;

class VismaNet : StandIn
{
    public override string Name => "vismanet";
    public override int Port => 10;
    public override string[] Hosts => new[] { "connect.visma.com" };

    static string Key(string resource) => resource switch
    {
        "inventory" => "inventoryNumber",
        "customerinvoice" or "customercreditnote" or "supplierinvoice" or "journaltransaction" => "referenceNumber",
        _ => "number",
    };

    /// <summary>{"value": x} becomes x, in depth; a field sent as {} (a value sent without its null) is not sent.</summary>
    static JsonNode? Plain(JsonNode? n) => n switch
    {
        JsonObject o when o.Count == 1 && o.ContainsKey("value") => Plain(o["value"]),
        JsonObject o => new JsonObject(o.Where(p => p.Value is not JsonObject { Count: 0 }).Select(p => KeyValuePair.Create(p.Key, Plain(p.Value)))),
        JsonArray a => new JsonArray(a.Select(Plain).ToArray()),
        _ => n?.DeepClone(),
    };

    /// <summary>A posted record in the shape the service reads it back in, in depth: a field sent as null is left unset,
    /// and a line's subaccount, sent as an array of segments, is read as {segments: [...]}.</summary>
    static void AsRead(JsonNode? n)
    {
        if (n is JsonObject o)
            foreach (var p in o.ToList())
            {
                if (p.Value == null) o.Remove(p.Key);
                else if (p.Key == "subaccount" && p.Value is JsonArray segments) { o.Remove(p.Key); o[p.Key] = new JsonObject { ["segments"] = segments }; AsRead(segments); }
                else AsRead(p.Value);
            }
        else if (n is JsonArray a) foreach (var i in a) AsRead(i);
    }

    /// <summary>The record's invoiceLines, taken out of it.</summary>
    static JsonArray? Lines(JsonObject o)
    {
        var lines = o["invoiceLines"] as JsonArray;
        o.Remove("invoiceLines");
        return lines;
    }

    static decimal? Number(JsonNode? n) => decimal.TryParse(Text(n), NumberStyles.Float, CultureInfo.InvariantCulture, out var d) ? d : null;

    /// <summary>A supplier invoice's sent invoiceLines applied, and what the service works out on it, as the top of this
    /// file says.</summary>
    void Worked(JsonObject invoice, JsonArray? sent)
    {
        var held = invoice["invoiceLines"] as JsonArray ?? (JsonArray)(invoice["invoiceLines"] = new JsonArray());
        foreach (var line in (sent ?? new JsonArray()).OfType<JsonObject>().Select(l => l.DeepClone().AsObject()))
        {
            string op = Text(line["operation"]) ?? "Insert";
            line.Remove("operation");
            var at = held.OfType<JsonObject>().FirstOrDefault(l => Text(l["lineNumber"]) == Text(line["lineNumber"]));
            if (op == "Delete") { if (at != null) held.Remove(at); }
            else if (op == "Update") { if (at != null) Query.Merge(at, line); }
            else { line["lineNumber"] = (int)held.Select(l => Number(l?["lineNumber"]) ?? 0).DefaultIfEmpty(0).Max() + 1; held.Add(line); }
        }
        string? own = Text(Items("currency").OfType<JsonObject>().FirstOrDefault(x => Text(x["isBaseCurrency"]) == "true")?["id"]);
        if (string.IsNullOrEmpty(Text(invoice["currencyId"])) && own != null) invoice["currencyId"] = own;
        string? currency = Text(invoice["currencyId"]);
        decimal? rate = Number(invoice["exchangeRate"]) ?? (own != null && string.Equals(currency, own, StringComparison.OrdinalIgnoreCase) ? 1
            : Number(Items("currencyrates").OfType<JsonObject>().FirstOrDefault(x => string.Equals(Text(x["currency"]), currency, StringComparison.OrdinalIgnoreCase))?["rate"]));
        var lines = (invoice["invoiceLines"] as JsonArray ?? new JsonArray()).OfType<JsonObject>().ToList();
        if (rate != null)
        {
            invoice["exchangeRate"] = rate;
            foreach (var l in lines) l["cost"] = Math.Round((Number(l["costInCurrency"]) ?? 0) * rate.Value, 2);
            invoice["detailTotal"] = lines.Sum(l => Number(l["cost"]) ?? 0);
        }
        else { invoice.Remove("detailTotal"); foreach (var l in lines) l.Remove("cost"); }
        invoice["detailTotalInCurrency"] = lines.Sum(l => Number(l["costInCurrency"]) ?? 0);
        if (Text(invoice["status"]) is null or "Hold" or "Balanced") invoice["status"] = Text(invoice["hold"]) == "true" ? "Hold" : "Balanced";
    }

    protected override async Task<bool> Handle(Call c)
    {
        if (c.Is("POST", "connect/token"))
        {
            var f = c.Form;
            f.TryGetValue("client_id", out var id);
            if (Items("clients").Count > 0 && !Items("clients").OfType<JsonObject>().Any(x => Text(x["client_id"]) == id
                    && Text(x["client_secret"]) == f.GetValueOrDefault("client_secret") && (x["tenant_id"] == null || Text(x["tenant_id"]) == f.GetValueOrDefault("tenant_id"))))
            {
                await c.Json(new { error = "invalid_client" }, 400);
                return true;
            }
            await Token(c, id ?? "");
            return true;
        }
        var m = Regex.Match(c.Path, @"^(?:.*?/)?(v[12])/(.+)$", RegexOptions.IgnoreCase);
        if (!m.Success) return false;
        string bearer = c.Header("Authorization").Replace("Bearer ", "");
        if (Where("tokens", "access_token", bearer).Count == 0)
        {
            await c.Json(new { message = "Unauthorized" }, 401);
            return true;
        }
        var parts = m.Groups[2].Value.Split('/');
        string resource = parts[0].ToLowerInvariant();
        if (resource == "dimension") return await Segments(c, parts.Skip(2).ToArray());
        string key = Key(resource);

        if (parts.Length >= 2 && parts[^1] == "attachment" && c.Method == "POST")
        {
            string id = parts[^2];
            var fileName = c.Ctx.Request.HasFormContentType ? c.Ctx.Request.Form.Files.FirstOrDefault()?.FileName : null;
            Add("attachments", new JsonObject { ["resource"] = resource, ["key"] = id, ["fileName"] = fileName, ["size"] = c.Bytes.Length }, null!);
            await c.Json(new { }, 200);
            return true;
        }
        if (parts.Length == 3 && parts[2] == "print" && c.Method == "GET")
        {
            var doc = Items("documents").OfType<JsonObject>().FirstOrDefault(d => Text(d["resource"])?.ToLowerInvariant() == resource && Text(d["key"]) == parts[1]);
            if (doc == null) return false;
            c.Ctx.Response.ContentType = "application/pdf";
            await c.Ctx.Response.Body.WriteAsync(Convert.FromBase64String(Text(doc["base64"]) ?? ""));
            return true;
        }
        // supplierinvoice/{documentType}/{number}[/action/release]
        string? docType = resource == "supplierinvoice" && parts.Length >= 3 ? parts[1] : null;
        string? itemKey = docType != null ? parts[2] : parts.Length >= 2 ? string.Join("/", parts.Skip(1)) : null;
        JsonObject? Find() => Items(resource).OfType<JsonObject>().FirstOrDefault(x => string.Equals(Text(x[key]), itemKey, StringComparison.OrdinalIgnoreCase)
            && (docType == null || x["documentType"] == null || string.Equals(Text(x["documentType"]), docType, StringComparison.OrdinalIgnoreCase)));

        if (c.Method == "GET" && itemKey == null)
        {
            var list = Items(resource).OfType<JsonObject>().Where(x => Filter(c, x)).ToList();
            if (c.Q("pageNumber") == "") { await c.Json(new JsonArray(Query.Copies(list).ToArray<JsonNode?>())); return true; }
            int size = int.TryParse(c.Q("pageSize"), out var s) ? s : 100;
            var page = Query.Copies(Query.Page(list, int.Parse(c.Q("pageNumber")), size));
            foreach (var i in page) i["metadata"] = new JsonObject { ["totalCount"] = list.Count };
            await c.Json(new JsonArray(page.ToArray<JsonNode?>()));
            return true;
        }
        if (c.Method == "GET")
        {
            var item = Find();
            if (item == null) return false;
            await c.Json(item);
            return true;
        }
        if (c.Method == "POST" && parts.Length == 1)
        {
            var item = Plain(c.JsonBody)!.AsObject();
            AsRead(item);
            lock (Lock)
            {
                if (resource == "supplierinvoice") Worked(item, Lines(item));
                if (item[key] == null)
                    item[key] = (Items(resource).Select(x => long.TryParse(Text(x?[key]), out var n) ? n : 0).DefaultIfEmpty(0).Max() + 1).ToString();
                item["lastModifiedDateTime"] = DateTime.Now.ToString("s");
                Add(resource, item, null!);
            }
            // as its item route: supplierinvoice/{documentType}/{key}
            string type = resource == "supplierinvoice" && item["documentType"] != null ? Text(item["documentType"]) + "/" : "";
            c.Ctx.Response.Headers.Location = $"{c.Ctx.Request.Scheme}://{c.Ctx.Request.Host}{c.Ctx.Request.Path.Value!.TrimEnd('/')}/{type}{Text(item[key])}";
            await c.Json(new { }, 201);
            return true;
        }
        if (c.Method == "POST" && parts.Length >= 2 && parts[^1] == "release")
        {
            var item = Find();
            if (item == null) return false;
            lock (Lock) { item["status"] = "Open"; item["lastModifiedDateTime"] = DateTime.Now.ToString("s"); Save(resource); }
            await c.Json(new { }, 204);
            return true;
        }
        if (c.Method == "PUT" || c.Method == "DELETE")
        {
            var item = Find();
            if (item == null) { await c.Json(new { message = $"{resource} {itemKey} not found" }, 404); return true; }
            lock (Lock)
            {
                if (c.Method == "DELETE") Items(resource).Remove(item);
                else
                {
                    var changes = Plain(c.JsonBody)!.AsObject();
                    AsRead(changes);
                    // a supplier invoice whose currency changes without a sent rate takes the new currency's rate
                    if (resource == "supplierinvoice" && changes["exchangeRate"] == null && changes["currencyId"] != null && Text(changes["currencyId"]) != Text(item["currencyId"])) item.Remove("exchangeRate");
                    var lines = resource == "supplierinvoice" ? Lines(changes) : null;
                    Query.Merge(item, changes);
                    if (resource == "supplierinvoice") Worked(item, lines);
                    item["lastModifiedDateTime"] = DateTime.Now.ToString("s");
                }
                Save(resource);
            }
            await c.Json(new { }, 204);
            return true;
        }
        return false;
    }

    static readonly string[] NotFilters = { "pageNumber", "pageSize", "lastModifiedDateTime", "lastModifiedDateTimeCondition", "periodId", "released", "status" };

    static bool Filter(Call c, JsonObject x)
    {
        var q = c.Ctx.Request.Query;
        if (q["lastModifiedDateTime"].ToString() is var since && since != "")
        {
            string cond = q["lastModifiedDateTimeCondition"].ToString() is var op && op != "" ? op : ">=";
            if (!Query.Matches(x["lastModifiedDateTime"], cond, since)) return false;
        }
        if (q["periodId"].ToString() is var period && period != "" && Text(x["financialPeriod"]) != period) return false;
        if (q["released"] == "1" && !(x["released"] is JsonValue r && r.TryGetValue<bool>(out var rel) && rel) && !string.Equals(Text(x["status"]), "Open", StringComparison.OrdinalIgnoreCase)
            && !string.Equals(Text(x["status"]), "Closed", StringComparison.OrdinalIgnoreCase)) return false;
        if (q["status"].ToString() is var status && status != "" && !string.Equals(Text(x["status"]), status, StringComparison.OrdinalIgnoreCase)) return false;
        return q.Where(p => !NotFilters.Contains(p.Key)).All(p => Query.Compare(x[p.Key], p.Value.ToString()) == 0);
    }

    async Task<bool> Segments(Call c, string[] rest)
    {
        var segments = Items("segments").OfType<JsonObject>();
        if (c.Method == "GET" && rest.Length == 0) { await c.Json(new JsonObject { ["segments"] = new JsonArray(Query.Copies(segments).ToArray<JsonNode?>()) }); return true; }
        var segment = segments.FirstOrDefault(s => rest.Length > 0 && Text(s["segmentId"]) == rest[0]);
        if (segment == null) return false;
        if (c.Method == "GET") { await c.Json(segment); return true; }
        if (c.Method != "PUT") return false;
        string first = "";
        lock (Lock)
        {
            var values = segment["segmentValues"] as JsonArray ?? (JsonArray)(segment["segmentValues"] = new JsonArray());
            foreach (var v in (c.JsonBody?["segmentValues"] as JsonArray ?? new JsonArray()).OfType<JsonObject>())
            {
                string id = Text(v["value"]) ?? "";
                if (first == "") first = id;
                var held = values.OfType<JsonObject>().FirstOrDefault(x => Text(x["valueId"]) == id);
                if (held == null) values.Add(held = new JsonObject { ["valueId"] = id });
                if (v["description"] != null) held["description"] = Plain(v["description"]);
                if (v["active"] != null) held["active"] = Plain(v["active"]);
            }
            segment["lastModified"] = DateTime.Now.ToString("s");
            Save("segments");
        }
        c.Ctx.Response.Headers.Location = $"{c.Ctx.Request.Scheme}://{c.Ctx.Request.Host}{c.Ctx.Request.Path}{(c.Ctx.Request.Path.Value!.EndsWith("/") ? "" : "/")}{first}";
        await c.Json(new { }, 200);
        return true;
    }
}
